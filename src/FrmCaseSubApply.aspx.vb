Imports System.Data
Imports System.Data.SqlClient

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports ToolsFun

Imports DB.LSBAct.DAT
Imports DB.ActComFun.DAT
Imports DB.BaseSql.DAT

''' <summary>
''' Page that lists the main records of the session year in DataGrid1 and lets the user add, edit,
''' delete and approve acmNo1 entries of the selected record through user controls loaded at run
''' time. The selected record's acmNo is kept in TBAcmWordNum.ToolTip and its acmNo1 is read from
''' objCtrl1. SetAllCtrlVariable pushes both into the other controls on load and again at PreRender.
''' ViewState("strWorkStatus") holds the mode (add, edit, search, save, cancel, Delete or empty),
''' which decides how buttons, grid links and checkbox handlers behave.
''' </summary>
Public Class FrmCaseSubApply
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Main user control, loaded on every request by LoadAllAscx. Its GetAcmNo1Val supplies the
    ''' current acmNo1 that the other controls and the save, delete and approval routines work on.
    ''' </summary>
    Private objCtrl1 As AppCtrls.UCActMain1
    ''' <summary>
    ''' Loaded only when strDefKidNum equals Prod in any letter case. Otherwise it stays Nothing,
    ''' and each use below checks for that first.
    ''' </summary>
    Private objCtrl2 As AppCtrls.UCActMainProd
    ''' <summary>
    ''' Loaded together with objCtrl2 for the Prod kind only; each use checks for Nothing.
    ''' </summary>
    Private objCtrl3 As AppCtrls.UCProdApply
    ''' <summary>
    ''' Loaded for every kind. CheckAllInputData copies its GetAllActVisaMoney total into objCtrl1's
    ''' money before a save.
    ''' </summary>
    Private objCtrl4 As AppCtrls.UCActVisa1 '登入新增設定，因為此UC跑在UCMain之後，才會設定登入時的承辦人與承辦股別

    ''' <summary>
    ''' Raw results of LoadControl, held as Object before the typed casts. PreRenderComplete sets
    ''' them back to Nothing.
    ''' </summary>
    Private objTmpCtrl1 As Object = New Object
    Private objTmpCtrl2 As Object = New Object
    Private objTmpCtrl3 As Object = New Object
    Private objTmpCtrl4 As Object = New Object

    ''' <summary>
    ''' Declared as Object, so its members are bound late. It becomes Nothing when the control fails
    ''' to load or when the menu yields no attribute code, and every use checks for Nothing first.
    ''' </summary>
    Private objCtrl7 As Object, objTmpCtrl7 As Object = New Object '自動付款的UC

    ''' <summary>
    ''' Session year and month, read on each load. The year scopes most queries and updates here;
    ''' the month sets the first DDLSortMonth index.
    ''' </summary>
    Dim intDefYear, intDefMonth As Integer

    ''' <summary>
    ''' Set by BindGrid1Data after it assigns DataGrid1.DataSource. PreRender binds once when it is
    ''' True and then clears it, so several handlers in one postback cause only one DataBind.
    ''' </summary>
    Dim BindFlag As Boolean = False
    Public strDefKidNum As String
    Dim strDefBaseKidNum As String
    ''' <summary>
    ''' Mode code taken from the menu's mod= setting. "2", "3" and "5" each pick the approval
    ''' checkbox this page works with; any other value leaves all three approval boxes disabled in
    ''' add and browse mode.
    ''' </summary>
    Public strModFlag As String  '功能選項
    ''' <summary>
    ''' Set by BtnSave_Click to the saved record's acmNo after a successful write. PreRender reads
    ''' it in the same request, moves the grid to that record and resets it to 0.
    ''' </summary>
    Dim intAddAcmNo As Integer
    ''' <summary>
    ''' acmNo1 of the entry just saved. PreRender copies a non-zero value into intFindAcmNo1 so that
    ''' objCtrl1 can reselect it.
    ''' </summary>
    Dim intAddAcmNo1 As Integer
    Dim intAddAcmYear As Integer
    Dim strDefUserNo, strDefUserName As String
    Dim strDefDepNo, strDefDepName As String
    Dim strDefRankNo, strDefTeamNo, strDefTeamName As String
    Dim strLoginDepNo, strLoginUserName, strLoginUserNo, strLoginDepName As String


    ''' <summary>
    ''' Updated through objCtrl1's DDLAcmNo1_ChangeEven event by SetDDLAcmNo1Flag, and handed back
    ''' to objCtrl1 in SetAllCtrlVariable.
    ''' </summary>
    Public bolDDLAcmNo1Flag As Boolean

    ''' <summary>
    ''' Menu setting LoadSortDepFlag. "0" makes DDLSortDep filter by work unit; any other value
    ''' filters by budget unit. This applies both to the grid queries and to the defaults pushed to
    ''' objCtrl1.
    ''' </summary>
    Dim strLoadSortDepFlag As String = "0"
    Dim strAcmWordNum As String
    ''' <summary>
    ''' Menu setting HisListFlag. 9, the default, limits the grid to the current user's records and
    ''' 2 limits it to the user's team; other values add no owner filter.
    ''' </summary>
    Dim intHisListFlag As Integer = 9
    Dim strAllowAdd As String
    Dim strShowNotUnitPass As String  '是否顯示已經通過承辦個判，尚未通過單位審核
    ''' <summary>
    ''' Word number of the record saved in this request. It is non-empty only after BtnSave_Click
    ''' succeeds, and it makes LoadGrid1Data OR that record into the rebind.
    ''' </summary>
    Dim strLoadAddMe As String = ""
    Dim strLoadWorkDepFlag As String '新增預設帶入的股別
    Dim strDefBgtKind As String  '預設進入時，預算別為何
    Dim strSortPassStage As String = "1"    '預設進入時，哪一階段通過為此頁顯示的資料
    Dim strCateGrpFlag As String  '跳拋檔時，要帶出同一科目相同的資料。ex. 採用合約就可以帶出同一案可能分為好幾筆不同科目代號的資料。
    Dim strEnableWorkUserName As String '是否可修改承辦人
    Dim strEnableMarkDate As String '是否可修改發文日期
    Dim strAtkCode As String = "" '取得增加按鈕時，需要權限的到表單清單，要先建立   此表單需要設定
    Dim strAtkCodeForTmpPay As String = "" '取得增加按鈕時，需要權限的到表單清單，要先建立   此表單需要設定，目前與Visa改變不同，因為自動付款是綁動支而不是會計室動支，因為會計室未必會用到動支。
    Dim strMenuID As String '這是程式選單代碼
    ''' <summary>
    ''' Menu setting NextYearFlag; "1" turns on bolCtrlShowNextYearFlag in objCtrl4.
    ''' </summary>
    Dim strDefNextYearFlag As String = ""
    Dim strDefUserLevel As String '使用者等級
    Dim strLockDate As String

    ''' <summary>
    ''' Menu setting AutoPassByModify; "1" in mode "2" pre-ticks CBAccPassFlag when BtnAddStatus
    ''' opens the form.
    ''' </summary>
    Dim strAutoPassByModify As String = "0"
    ''' <summary>
    ''' One-shot acmNo1 to reselect. It is set after a save (through PreRender) or by a search text
    ''' of the form number-acmNo1, and SetAcmNo1Data hands it to objCtrl1 and clears it.
    ''' </summary>
    Dim intFindAcmNo1 As Integer

#Region " SetText Value  "

    ''' <summary>
    ''' Handler for objCtrl4's GetAcmMarkDate event. It fills the ByRef argument with the text of
    ''' TBAcmMarkDate, so objCtrl4 uses the date shown on the page.
    ''' </summary>
    Private Sub SetAcmMarkDateForObj(ByRef parAcmMarkDate As String)
        parAcmMarkDate = TBAcmMarkDate.Text

    End Sub

    '後面控制項，要傳入參數改變前面控制項的設定
    Private Sub SetQuotFlag(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String, ByRef parPassMemo As String, ByRef parPassMoney As Double)

        ' Handler for objCtrl2's SetQuotFlag event. "1" ticks CBSecrearyFlag and any other value
        ' clears it. The tooltip then becomes user and time joined by the full-width bar ｜: user A
        ' and time T give "A｜T", while an empty user leaves only the time. SetCBStatus splits this
        ' format back.
        If parQuot = "1" Then
            CBSecrearyFlag.Checked = True
        Else
            CBSecrearyFlag.Checked = False
        End If

        CBSecrearyFlag.ToolTip = IIf(parUserName Is Nothing, "", parUserName)

        If CBSecrearyFlag.ToolTip <> "" And IIf(parDateTime Is Nothing, "", parDateTime) <> "" Then
            CBSecrearyFlag.ToolTip += "｜" & parDateTime
        Else
            CBSecrearyFlag.ToolTip += parDateTime
        End If

    End Sub

    ''' <summary>
    ''' Handler for objCtrl2's GetCBStatus event, the reverse of SetQuotFlag, reporting the
    ''' secretary checkbox through the ByRef arguments. If the box is ticked with an empty tooltip,
    ''' the tick is new, so the login name and the current time are returned. A tooltip such as
    ''' "A｜T" is split back into A and T. An unticked box returns "0" and empty strings.
    ''' </summary>
    Private Sub SetCBStatus(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String)

        If CBSecrearyFlag.Checked = True Then
            parQuot = IIf(CBSecrearyFlag.Checked = True, "1", "0")

            If CBSecrearyFlag.ToolTip = "" Then
                parUserName = strLoginUserName
                parDateTime = DateTime.Now

            Else
                Dim strTmpAry() As String = CBSecrearyFlag.ToolTip.Split("｜")
                parUserName = strTmpAry(0)
                parDateTime = strTmpAry(1)

            End If


        Else
            parQuot = "0"
            parUserName = ""
            parDateTime = ""

        End If

    End Sub

    ''' <summary>
    ''' Handler for objCtrl1's SetVisaTypeVal event; it copies six option flags onto the option
    ''' checkboxes. Each box is looked up with FindControl and skipped when the page has no control
    ''' with that ID.
    ''' </summary>
    Private Sub SetVisaTypeVal(ByVal parDocFlag As Boolean, ByVal parSeparateFlag As Boolean, ByVal parAllowanceFlag As Boolean,
                                ByVal parEtcPayment As Boolean, ByVal parAutoBidFlag As Boolean, ByVal parAutoTmpPay As Boolean)

        Dim objTmpCB As CheckBox
        objTmpCB = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = parAllowanceFlag
        End If

        objTmpCB = CType(Me.FindControl("CBSeparateFlag"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = parSeparateFlag
        End If

        objTmpCB = CType(Me.FindControl("CBEPayment"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = parEtcPayment
        End If

        objTmpCB = CType(Me.FindControl("CBDocFlag"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = parDocFlag
        End If

        objTmpCB = CType(Me.FindControl("CBAutoBid"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = parAutoBidFlag
        End If

        objTmpCB = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = parAutoTmpPay
        End If

    End Sub

    ''' <summary>
    ''' Handler for SetBtnStatusByVisaMoneyLeft, raised by objCtrl1 and objCtrl4. A True argument
    ''' disables the matching button and False leaves it alone. This routine therefore only turns
    ''' buttons off; CheckBtnFun or BtnSaveStatus has to turn them on again.
    ''' </summary>
    Private Sub SetBtnEnabledByVisaMoney(Optional ByVal parAddFlag As Boolean = False,
                                         Optional ByVal parEditFlag As Boolean = False,
                                                   Optional ByVal parDelFlag As Boolean = False)

        If parAddFlag = True Then BtnAdd.Enabled = False

        If parEditFlag = True Then BtnEdit.Enabled = False

        If parDelFlag = True Then BtnDelete.Enabled = False

    End Sub

    Private Sub SetDDLAcmNo1Flag(parFlag As Boolean) '之所以要設定，是因為有可能所有動支項目都會併同顯示同一筆請使用者選擇的資料。
        bolDDLAcmNo1Flag = parFlag
    End Sub

#End Region

#Region " GetText Value  "

    ''' <summary>
    ''' Handler for the GetCurrentAcmNo1Val event of objCtrl2 and objCtrl4. It reads the acmNo1 now
    ''' chosen in objCtrl1 (0 if objCtrl1 is missing) and pushes it into every loaded control, so
    ''' all of them follow the entry selected in objCtrl1.
    ''' </summary>
    Private Sub GetCurrentAcmNo1Val()
        Dim intCurValue = 0

        If objCtrl1 IsNot Nothing Then
            intCurValue = objCtrl1.GetAcmNo1Val  '取得目前UC動支項目的再簽次號的值
        End If


        If objCtrl2 IsNot Nothing Then objCtrl2.SetDefAcmNo1 = intCurValue
        If objCtrl3 IsNot Nothing Then objCtrl3.SetDefAcmNo1 = intCurValue
        If objCtrl4 IsNot Nothing Then objCtrl4.SetDefAcmNo1 = intCurValue


        If objCtrl7 IsNot Nothing Then

            ' The auto-payment control also needs a pay number. GetTmpPayNo looks it up for the
            ' acmNo held in TBAcmWordNum.ToolTip; Val of empty text gives 0.
            Dim intAcpPayNo As Integer = GetTmpPayNo(Val(TBAcmWordNum.ToolTip), intCurValue)
            objCtrl7.intCtrlAcmNo1 = intCurValue
            objCtrl7.intCtrlAcpPayNo = intAcpPayNo

        End If

    End Sub

    ''' <summary>
    ''' Returns the lowest acpPayNo in actPay for the session year, acmNo and acmNo1, treating a
    ''' NULL acmNo1 as 0. The arguments are integers and go into the SQL text as digits: acmNo 57
    ''' and acmNo1 2 give "And acmNo=57 And IsNull(acmNo1,0)=2 Order By 1". Top 1 with ascending
    ''' order picks the smallest number.
    ''' </summary>
    Private Function GetTmpPayNo(ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer) As Integer

        Dim SelSqlStr As String = " Select Top 1 " & _
                        "acpPayNo From actPay Where acmYear=" & intDefYear & _
                         " And acmNo=" & parAcmNo & _
                         " And IsNull(acmNo1,0)=" & parAcmNo1 & _
                         " Order By 1 "

        Return CInt(MsDbFun.GetDbVal(SelSqlStr))
    End Function

#End Region

    ''' <summary>
    ''' Runs on every request. It checks the session, reads session and menu settings, rebuilds the
    ''' dynamic user controls and their event wiring, and on the first visit fills the filters and
    ''' requests the first grid binding. Postback event handlers run after this, so
    ''' SetAllCtrlVariable at the end has already pushed the current record into the controls when
    ''' they run.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim SysSelMnu As SortedList

        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1)  '每次載入時是否尚存在。


        intDefYear = CInt(Session("Default_Year"))
        intDefMonth = CInt(Session("Default_Month"))

        '設定Session變數==========================================================
        intDefYear = CInt(Session("Default_Year"))              '代入登錄年度
        intDefMonth = CInt(Session("Default_Month"))

        strDefDepNo = Session("Default_UnitNo")
        strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo")
        strDefTeamNo = Session("default_TeamNo")
        strDefTeamName = Session("default_TeamName")

        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName") '登錄者姓名
        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")

        ' An empty session level becomes "9". CheckBtnFun compares the level as a number, and only
        ' levels of 2 or lower get the unrestricted buttons.
        strDefUserLevel = Session("default_Level")
        If strDefUserLevel = "" Then strDefUserLevel = "9"

        ' Appending "" turns a missing session value into an empty string. An empty lock date
        ' falls back to the fixed default literal, and the value is later passed to CheckLockDate.
        strLockDate = Session("LockDate") & ""
        If strLockDate = "" Then strLockDate = "1911/01/01"

        ' User the Querystring input
        strMenuID = Request.QueryString("MenuID")
        ' A MenuID is required. Without one, or when GetMenuModeDT returns no PK_MnuNo for it, the
        ' page shows a no-permission message and ends the response.
        If strMenuID <> Nothing Then
            SysSelMnu = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(strMenuID, Nothing)
            If SysSelMnu("PK_MnuNo") & "" = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                ' mnuMode holds settings as key=value pairs joined by &. Keys match
                ' case-insensitively and unknown keys are ignored. For example,
                ' mod=2&AcmKidNum=Prod sets strModFlag to "2" and strDefKidNum to "Prod", which
                ' makes LoadAllAscx load the Prod controls.
                Dim strTmpAry() As String = Split(SysSelMnu("mnuMode") & "", "&")
                For i As Integer = 0 To UBound(strTmpAry)
                    If LCase(Split(strTmpAry(i), "=")(0)) = "mod" Then
                        strModFlag = Split(strTmpAry(i), "=")(1)
                    ElseIf LCase(Split(strTmpAry(i), "=")(0)) = LCase("AcmKidNum") Then
                        strDefKidNum = Split(strTmpAry(i), "=")(1)
                    ElseIf LCase(Split(strTmpAry(i), "=")(0)) = LCase("BaseAcmKidNum") Then
                        strDefBaseKidNum = Split(strTmpAry(i), "=")(1)
                    ElseIf LCase(Split(strTmpAry(i), "=")(0)) = LCase("LoadSortDepFlag") Then
                        strLoadSortDepFlag = Split(strTmpAry(i), "=")(1)
                    ElseIf LCase(Split(strTmpAry(i), "=")(0)) = LCase("HisListFlag") Then
                        ' The text value is converted to Integer on assignment, so the HisListFlag
                        ' setting must be numeric.
                        intHisListFlag = Split(strTmpAry(i), "=")(1)
                    ElseIf LCase(Split(strTmpAry(i), "=")(0)) = LCase("AllowAdd") Then
                        strAllowAdd = Split(strTmpAry(i), "=")(1)
                    ElseIf LCase(Split(strTmpAry(i), "=")(0)) = LCase("ShowNotUnitPass") Then
                        strShowNotUnitPass = Split(strTmpAry(i), "=")(1)
                    ElseIf LCase(Split(strTmpAry(i), "=")(0)) = LCase("loadWorkDepflag") Then
                        ' For loadWorkDepflag, EnableWorkUserName, EnableMarkDate and
                        ' AutoPassByModify, an empty value is stored as "0".
                        strLoadWorkDepFlag = IIf(Split(strTmpAry(i), "=")(1) & "" = "", "0", Split(strTmpAry(i), "=")(1))
                    ElseIf LCase(Split(strTmpAry(i), "=")(0)) = LCase("SortPassStage") Then
                        strSortPassStage = Split(strTmpAry(i), "=")(1)
                    ElseIf LCase(Split(strTmpAry(i), "=")(0)) = LCase("CateGrpFlag") Then
                        strCateGrpFlag = Split(strTmpAry(i), "=")(1)
                    ElseIf LCase(Split(strTmpAry(i), "=")(0)) = LCase("EnableWorkUserName") Then
                        strEnableWorkUserName = IIf(Split(strTmpAry(i), "=")(1) & "" = "", "0", Split(strTmpAry(i), "=")(1))
                    ElseIf LCase(Split(strTmpAry(i), "=")(0)) = LCase("EnableMarkDate") Then
                        strEnableMarkDate = IIf(Split(strTmpAry(i), "=")(1) & "" = "", "0", Split(strTmpAry(i), "=")(1))
                    ElseIf LCase(Split(strTmpAry(i), "=")(0)) = LCase("NextYearFlag") Then
                        strDefNextYearFlag = Split(strTmpAry(i), "=")(1)
                    ElseIf LCase(Split(strTmpAry(i), "=")(0)) = LCase("AutoPassByModify") Then
                        strAutoPassByModify = IIf(Split(strTmpAry(i), "=")(1) & "" = "", "0", Split(strTmpAry(i), "=")(1))

                    End If
                Next
            End If
        Else
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        ' Optional acmwordnum query value. When present, LoadGrid1Data limits the grid to that
        ' word number and clears the month and pass filters, and also the department filter in
        ' modes 2 and 3.
        strAcmWordNum = Request.QueryString("acmwordnum") & ""

        '載入所有的Ascx，必須在檢查完進入權限後才可載入
        Call LoadAllAscx()

        '先從動支項目的UC中取得此動支新增時需要維持的權限項目，以後即不再取得
        If strAtkCodeForTmpPay & "" = "" Then

            ' The field starts empty on every request, so this lookup runs on each load. The menu
            ' alias is preferred, with the menu name used when the alias is empty. The attribute
            ' code found is passed to objCtrl7 as strCtrlAtkCode.
            Dim strTmpMenuName As String = ""

            strTmpMenuName = SysSelMnu("mnuAlias") & ""

            If strTmpMenuName = "" Then strTmpMenuName = SysSelMnu("mnuName") & ""

            strAtkCodeForTmpPay = DB.AttItems.DAT.attGroupItem.GetAttItemForMenuVal(strTmpMenuName & "")

            ' Without an attribute code the page drops its references to the auto-payment control,
            ' so every later step that checks objCtrl7 skips it for this request.
            If strAtkCodeForTmpPay & "" = "" Then
                objCtrl7 = Nothing
                objTmpCtrl7 = Nothing
            End If

        End If

        ' The TablePass block is shown only in mode "2".
        If strModFlag = "2" Then
            TablePass.Visible = True
        Else
            TablePass.Visible = False
        End If

        '第一次進入時，掛載事件於Enabled
        If Not IsPostBack Then

            '第一次進入時，將Ddl月份的選項Index設定為Default月份Index，這樣設定可排除1月時，Index 設定為0時會有錯誤訊息
            DDLSortMonth.SelectedIndex = intDefMonth

            ' The browser asks for two confirmations, and both must be accepted before the delete
            ' postback is sent.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")

            ' The explicit postback reference after DisableAfterSubmit() still delivers the
            ' BtnSave click to BtnSave_Click once the client script has run.
            BtnSave.Attributes.Add("onclick", "DisableAfterSubmit();" & Page.GetPostBackEventReference(BtnSave) & ";")

            If strModFlag = "2" Then
                ' Mode "2" fills the list from GetDepDT without a unit filter, passing "......" as
                ' the extra item text, and preselects the user's own unit. Other modes list only
                ' the user's unit.
                With DDLSortDep
                    ToolsFun.WebDDListFun.SetItems(DDLSortDep, _
                                      DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Today, , False), _
                                      "......")
                    DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortDep.Items, strDefDepNo)  '複製後就不應再設定值
                End With
            Else
                With DDLSortDep
                    ToolsFun.WebDDListFun.SetItems(DDLSortDep, _
                                        DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, strDefDepNo, Nothing, Today), Nothing)

                End With
            End If

            ' Puts buttons and checkboxes into browse mode before the first binding.
            Call BtnSaveStatus()

            '第一次進入時，一定要先關閉所有UC，再綁定第一筆資料
            BindGrid1Data()

        End If

        ' Hidden field that exposes the current mode to the browser side.
        TBModFlag.Value = strModFlag

        ' Runs after posted values are loaded and before postback events, so handlers that call
        ' into the controls see the current acmNo and option flags.
        SetAllCtrlVariable()

    End Sub

    ''' <summary>
    ''' Finishes the grid work after all event handlers have run. It binds DataGrid1 when BindFlag
    ''' is set, then picks a row and loads the header fields according to
    ''' ViewState("strWorkStatus").
    ''' </summary>
    Private Sub FrmCaseSubApply_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender

        If BindFlag = True Then
            DataGrid1.DataBind()
            BindFlag = False
        End If

        ' After BtnSearch_Click the grid is reloaded and bound here. The selected row is clamped
        ' and marked "V" in cell 0, and cells 2 and 4 of that row are passed to GetCurrentData as
        ' acmNo and word number.
        If ViewState("strWorkStatus") = "search" Then

            BindGrid1Data()
            BindFlag = False

            ViewState("strWorkStatus") = ""
            DataGrid1.DataBind()

            If DataGrid1.Items.Count > 0 Then
                CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"

                Call GetCurrentData(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(4).Text)
            End If
        ElseIf ViewState("strWorkStatus") <> "add" And ViewState("strWorkStatus") <> "edit" Then

            ' Browse states (empty, save, cancel, Delete). A record saved in this request
            ' (intAddAcmNo not 0) is located with MoveToCurrentData, and its acmNo1 is queued in
            ' intFindAcmNo1 for objCtrl1. Otherwise the selected row's header fields are loaded.
            ' An empty grid clears the header fields, which leaves the tooltip acmNo empty.
            If DataGrid1.Items.Count > 0 Then

                CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"

                If intAddAcmNo <> Nothing And intAddAcmNo <> 0 Then
                    Call MoveToCurrentData(intAddAcmNo)
                    If intAddAcmNo1 <> Nothing And intAddAcmNo1 <> 0 Then
                        intFindAcmNo1 = intAddAcmNo1
                    End If
                    ' Reset so the jump to the saved record happens only once.
                    intAddAcmNo = 0
                Else
                    Call GetCurrentData(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(4).Text)
                End If

            Else

                TBAcmWordNum.Text = ""
                TBAcmWordNum.ToolTip = ""
                TBWordSubNum.Text = ""
                TBAcmMarkDate.Text = ""
                TBAcmMoney.Text = ""

            End If
            ' The status is cleared after a browse-state render, so the next postback starts from
            ' the empty state.
            ViewState("strWorkStatus") = ""
            ' '區分是 Insert/Update else Cancel
        Else  '如果有增加，則呼叫UC的時候，將會有AddData 的 Function去處理，其中會傳回再簽次號，所以會自行新增，而不需要如下這段，而此段本來的用法是在修改進入，於DDLsort Depend 時補取再簽次號的資料
            ' In add and edit mode only the row marker is refreshed; the header fields keep the
            ' values being edited.
            If DataGrid1.Items.Count > 0 Then

                CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            End If

        End If

        ' Pushed again because the header fields and selection may have changed above. The user
        ' controls' own PreRender runs after the page's, so they see these values.
        Call SetAllCtrlVariable()  '與上面的SetControlVariable做同樣的工作

    End Sub

    ''' <summary>
    ''' Runs after every PreRender. It builds the print link from the final record keys, detaches
    ''' every handler attached in LoadAllAscx and drops the control references. Outside add and edit
    ''' mode it then recalculates buttons and approval boxes with CheckBtnFun, which is the last
    ''' page code to set them.
    ''' </summary>
    Private Sub FrmCaseSubApply_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete

        ' Query fragment for the report menu: year, acmNo from the tooltip, word number, acmNo1
        ' from objCtrl1, pay year and number fixed at 0, the kind, and fixed page quantities 7 and
        ' 43.
        Dim ShowUrl As String = "&acmYear=" & intDefYear & "&acmNo=" & Val(TBAcmWordNum.ToolTip) & "&acmwordnum=" & TBAcmWordNum.Text & _
            "&acmNo1=" & objCtrl1.GetAcmNo1Val & "&acpPayYear=0&acpPayNo=0&acmkidnum=" & strDefKidNum & "&page1qty=7&page2qty=43"
        BtnPrint1.Attributes.Add("onclick", "fnCallReportMenu('" + ShowUrl + "');")

        With objCtrl1
            RemoveHandler .DDLAcmNo1_ChangeEven, AddressOf SetDDLAcmNo1Flag
            RemoveHandler .CallSearchFun, AddressOf CallSearchFun
            RemoveHandler .GetAllSessionData_Even, AddressOf SetAllCtrlVariable
            RemoveHandler .SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
            RemoveHandler .SetVisaTypeVal, AddressOf SetVisaTypeVal
            RemoveHandler .SetAccPassVal, AddressOf SetAccPassVal
            RemoveHandler .SetSecPassVal, AddressOf SetSecPassVal
            RemoveHandler .SetAcmUnitPassVal, AddressOf SetAcmUnitPassVal
            RemoveHandler .SetAcmNo1Data, AddressOf SetAcmNo1Data
        End With

        If objCtrl2 IsNot Nothing Then
            With objCtrl2
                RemoveHandler .GetCurrentAcmNo1Val, AddressOf GetCurrentAcmNo1Val
                RemoveHandler .GetCBStatus, AddressOf SetCBStatus
                RemoveHandler .SetQuotFlag, AddressOf SetQuotFlag
            End With
        End If

        With objCtrl4
            RemoveHandler .GetCurrentAcmNo1Val, AddressOf GetCurrentAcmNo1Val
            RemoveHandler .SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
            RemoveHandler .GetAcmMarkDate, AddressOf SetAcmMarkDateForObj
        End With

        ' References are cleared at the end of the request; LoadAllAscx creates fresh controls on
        ' the next request.
        If Not objTmpCtrl1 Is Nothing Then objTmpCtrl1 = Nothing
        If Not objTmpCtrl2 Is Nothing Then objTmpCtrl2 = Nothing
        If Not objTmpCtrl3 Is Nothing Then objTmpCtrl3 = Nothing
        If Not objTmpCtrl4 Is Nothing Then objTmpCtrl4 = Nothing

        If objCtrl1 IsNot Nothing Then objCtrl1 = Nothing
        If objCtrl2 IsNot Nothing Then objCtrl2 = Nothing
        If objCtrl3 IsNot Nothing Then objCtrl3 = Nothing
        If objCtrl4 IsNot Nothing Then objCtrl4 = Nothing

        objTmpCtrl7 = Nothing
        objCtrl7 = Nothing

        If Me.ViewState("strWorkStatus") <> "add" And Me.ViewState("strWorkStatus") <> "edit" Then
            Call CheckBtnFun()
        End If

    End Sub

    ''' <summary>
    ''' Handler for objCtrl1's SetAcmNo1Data event. It returns the pending acmNo1 and resets it to
    ''' 0, so a value queued after a save or by a search is delivered once. With nothing pending,
    ''' objCtrl1 receives 0.
    ''' </summary>
    Private Sub SetAcmNo1Data(ByRef parAcmNo1 As Integer)

        parAcmNo1 = intFindAcmNo1
        intFindAcmNo1 = 0

    End Sub

#Region " Relative Web User Controls Function  "

    ''' <summary>
    ''' Creates this request's user controls and wires their events. It runs on every load after the
    ''' permission check, because dynamically added controls must be recreated on each postback for
    ''' their state and events to work. Which controls exist depends on strDefKidNum, parsed just
    ''' before.
    ''' </summary>
    Private Sub LoadAllAscx()

        Dim objTmpHolder As PlaceHolder

        '載入Ascx物件
        objTmpCtrl1 = LoadControl("..\AppCtrls\CtrlsAct\UCActMain1.ascx")
        objTmpCtrl4 = LoadControl("..\AppCtrls\CtrlsAct\UCActVisa1.ascx")

        ' These two controls are loaded for every kind, and many routines below call them
        ' directly.
        objCtrl1 = CType(objTmpCtrl1, AppCtrls.UCActMain1)
        objCtrl4 = CType(objTmpCtrl4, AppCtrls.UCActVisa1)

        'add控制項到容器中
        PlaceHolder1.Controls.Add(objCtrl1)
        PlaceHolder4.Controls.Add(objCtrl4)

        '切換UC控制項

        Select Case LCase(strDefKidNum)

            ' Only the Prod kind (any letter case) adds objCtrl2 and objCtrl3, each placed only
            ' when its placeholder exists. Case and every other kind add nothing here.
            Case LCase("Prod")

                objTmpCtrl2 = LoadControl("..\AppCtrls\CtrlsProd\UCActMainProd.ascx")
                If Not objTmpCtrl2 Is Nothing Then objCtrl2 = CType(objTmpCtrl2, AppCtrls.UCActMainProd)

                objTmpHolder = CType(Me.FindControl("PlaceHolder2"), PlaceHolder)
                If Not objCtrl2 Is Nothing Then
                    If Not objTmpHolder Is Nothing Then
                        objTmpHolder.Controls.Add(objCtrl2)
                    End If
                End If

                objTmpCtrl3 = LoadControl("..\AppCtrls\CtrlsProd\UCProdApply.ascx")
                If Not objTmpCtrl3 Is Nothing Then objCtrl3 = CType(objTmpCtrl3, AppCtrls.UCProdApply) '請購項目

                objTmpHolder = CType(Me.FindControl("PlaceHolder3"), PlaceHolder)
                If Not objCtrl3 Is Nothing Then
                    If Not objTmpHolder Is Nothing Then
                        objTmpHolder.Controls.Add(objCtrl3)
                    End If
                End If

            Case LCase("Case")
            Case Else
        End Select


        '再將自動付款新增至Ascx物件中
        objTmpHolder = CType(Me.FindControl("PlaceHolder7"), PlaceHolder)
        ' The auto-payment control is loaded only when PlaceHolder7 exists. A load failure is
        ' caught and leaves objCtrl7 as Nothing, so the page runs without it.
        If Not objTmpHolder Is Nothing Then
            Try
                objTmpCtrl7 = LoadControl("..\AppCtrlGrpItem\CtrlPayGrpItemData.ascx")
                objCtrl7 = objTmpCtrl7
                If Not objCtrl7 Is Nothing Then objTmpHolder.Controls.Add(objCtrl7)
            Catch ex As Exception
                objTmpCtrl7 = Nothing
                objCtrl7 = Nothing
            End Try
        End If

        ' objCtrl1 raises these events back into the page. Each handler attached here is removed
        ' again in PreRenderComplete.
        With objCtrl1

            AddHandler .DDLAcmNo1_ChangeEven, AddressOf SetDDLAcmNo1Flag
            AddHandler .CallSearchFun, AddressOf CallSearchFun
            AddHandler .GetAllSessionData_Even, AddressOf SetAllCtrlVariable
            AddHandler .SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney

            AddHandler .SetVisaTypeVal, AddressOf SetVisaTypeVal
            AddHandler .SetAccPassVal, AddressOf SetAccPassVal
            AddHandler .SetAccPassVal, AddressOf SetAccPassVal
            AddHandler .SetSecPassVal, AddressOf SetSecPassVal
            AddHandler .SetAcmUnitPassVal, AddressOf SetAcmUnitPassVal

            AddHandler .SetAcmNo1Data, AddressOf SetAcmNo1Data
        End With

        '其他UC
        If Not objCtrl2 Is Nothing Then

            ' objCtrl2 drives the secretary checkbox through GetCBStatus and SetQuotFlag, and asks
            ' for the current acmNo1.
            With objCtrl2
                AddHandler .GetCurrentAcmNo1Val, AddressOf GetCurrentAcmNo1Val
                AddHandler .GetCBStatus, AddressOf SetCBStatus
                AddHandler .SetQuotFlag, AddressOf SetQuotFlag
            End With

        End If

        ' objCtrl4 asks for the current acmNo1 and the mark date, and can disable buttons through
        ' SetBtnStatusByVisaMoneyLeft.
        If Not objCtrl4 Is Nothing Then
            With objCtrl4
                AddHandler .GetCurrentAcmNo1Val, AddressOf GetCurrentAcmNo1Val
                AddHandler .SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
                AddHandler .GetAcmMarkDate, AddressOf SetAcmMarkDateForObj
            End With
        End If

    End Sub

    ''' <summary>
    ''' Handler for objCtrl1's CallSearchFun event. It builds a search text from the current word
    ''' number and the given acmNo1 and calls the search handler directly. If TBAcmWordNum shows W
    ''' and parAcmNo1 is 2, the text is W-2, which the search splits to reselect acmNo1 2.
    ''' </summary>
    Private Sub CallSearchFun(ByVal parAcmNo1 As Integer)

        TBSearchSql.Text = TBAcmWordNum.Text & "-" & parAcmNo1
        TBSearchSql_TextChanged(TBSearchSql, Nothing)
    End Sub

    ''' <summary>
    ''' Handler for objCtrl1's SetAccPassVal event, which shows the accounting pass state. Unlike
    ''' the other two pass setters, it always sets the tooltip to user｜date, so an unpassed record
    ''' with empty user and date still gets a lone bar.
    ''' </summary>
    Private Sub SetAccPassVal(ByVal parAccPassFlag As String, ByVal parPassUserName As String, ByVal parPassDate As String,
                         ByVal parPassMemo As String, Optional ByVal parPassMoney As Double = 0)

        Dim objTmpCtrl As TextBox

        CBAccPassFlag.Checked = IIf(parAccPassFlag & "" = "1", True, False)
        CBAccPassFlag.ToolTip = parPassUserName & "｜" & parPassDate

        objTmpCtrl = CType(Me.FindControl("TBAcmPassDate"), TextBox)
        If objTmpCtrl IsNot Nothing Then
            objTmpCtrl.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(parPassDate) & ""
        End If

        objTmpCtrl = CType(Me.FindControl("TBAcmPassMoney"), TextBox)
        If Not objTmpCtrl Is Nothing Then
            ' Money is shown with thousands separators and no decimals; 12345.6 becomes 12,346.
            objTmpCtrl.Text = Format(parPassMoney, "#,0")
        End If

        objTmpCtrl = CType(Me.FindControl("TBAcmPassMemo"), TextBox)
        If objTmpCtrl IsNot Nothing Then
            objTmpCtrl.Text = parPassMemo & ""
        End If

    End Sub

    ''' <summary>
    ''' Handler for objCtrl1's SetAcmUnitPassVal event. The tooltip user｜date is set only when the
    ''' flag is "1" and cleared otherwise. AccPassProcess and SetSecPass write the unit flag
    ''' themselves only when this tooltip, with the bar removed, is empty.
    ''' </summary>
    Private Sub SetAcmUnitPassVal(ByVal parAcmUnitPassFlag As String, ByVal parAcmUnitPassName As String, ByVal parAcmUnitPassDate As String,
                         ByVal parAcmUnitPassMemo As String, Optional ByVal parAcmUnitPassMoney As Double = 0)

        CBAcmUnitPassFlag.Checked = IIf(parAcmUnitPassFlag & "" = "1", True, False)
        If parAcmUnitPassFlag & "" = "1" Then
            CBAcmUnitPassFlag.ToolTip = parAcmUnitPassName & "｜" & parAcmUnitPassDate
        Else
            CBAcmUnitPassFlag.ToolTip = ""
        End If

    End Sub

    ''' <summary>
    ''' Handler for objCtrl1's SetSecPassVal event, using the same tooltip rule as
    ''' SetAcmUnitPassVal. AccPassProcess looks for "-(代)" in this tooltip to decide which secretary
    ''' tick it may clear.
    ''' </summary>
    Private Sub SetSecPassVal(ByVal parAcmSecPassFlag As String, ByVal parAcmSecPassName As String, ByVal parAcmSecPassDate As String,
                          ByVal parAcmSecPassMemo As String, Optional ByVal parAcmSecPassMoney As Double = 0)

        CBSecrearyFlag.Checked = IIf(parAcmSecPassFlag & "" = "1", True, False)
        If parAcmSecPassFlag & "" = "1" Then
            CBSecrearyFlag.ToolTip = parAcmSecPassName & "｜" & parAcmSecPassDate

        Else
            CBSecrearyFlag.ToolTip = ""

        End If

    End Sub

    ''' <summary>
    ''' Pushes the page's current state into each loaded control: work status, session year and
    ''' month, acmNo from TBAcmWordNum.ToolTip (0 when empty), acmNo1 from objCtrl1, mode, kind and
    ''' option flags. It is called from Page_Load, from PreRender and by objCtrl1's
    ''' GetAllSessionData_Even event.
    ''' </summary>
    Private Sub SetAllCtrlVariable()
        Dim intAcmNo1 As Integer
        Dim chkBox As CheckBox

        ' Read before anything is set, so every control below receives the same acmNo1.
        intAcmNo1 = objCtrl1.GetAcmNo1Val

        With objCtrl1

            '共用控制項
            .SetWorkStatus = ViewState("strWorkStatus")  '增加皆有的控制項
            .SetDefYear = intDefYear
            .SetDefMonth = intDefMonth
            .SetDefAcmNoPrv = Val(TBAcmWordNum.ToolTip)
            .strCtrlAcmKidNum = strDefKidNum '類別
            .strCtrlModFlag = strModFlag '狀態

            .strCtrlStageFlag = "1"

            '設定是否選擇DDLACmNo1的Flag
            .bolDDLAcmNo1Flag = bolDDLAcmNo1Flag

            '傳至UC開啟進入時預設的承辦人及承辦股別，注意非搜尋時預設，搜尋結果時要靠DataGrid的Bind時指定
            .strCtrlLoginDepNo = strLoginDepNo
            .strCtrlLoginUserName = strLoginUserName
            .strCtrlDefWorkDepNo = strDefDepNo
            .strCtrlDefUserName = strDefUserName

            '新增時要使用到的此項設定
            .strSetWorkUserName = strDefUserName

            '給UC檢查在新增時要不要帶入此參數
            .strDocFlag = IIf(CBDocFlag.Checked = True, "1", "0")
            ' Option boxes are sent as "1" or "0". Boxes looked up with FindControl are sent only
            ' when the page has them.
            .strSeparateFlag = IIf(CBSeparateFlag.Checked, "1", "0")
            .strAllowanceFlag = IIf(CBAllowanceFlag.Checked, "1", "0")
            chkBox = CType(Me.FindControl("CBAutoBid"), CheckBox)
            If Not chkBox Is Nothing Then
                .strAutoBidFlag = IIf(chkBox.Checked, "1", "0")
            End If

            chkBox = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
            If Not chkBox Is Nothing Then
                .strAutoPrePayFlag = IIf(chkBox.Checked, "1", "0")
            End If

            .strCtrlBaseAcmKidNum = strDefBaseKidNum  '基本類別
            .strCtrlAcmKidNum = strDefKidNum  '類別
            .strCtrlCateGrpFlag = strCateGrpFlag

            '分開付款新增預設設定屬性
            chkBox = CType(Me.FindControl("CBEPayment"), CheckBox)
            If chkBox IsNot Nothing Then
                .strCtrlAcmEtcPayment = IIf(chkBox.Checked, "1", "0")
            End If

            '設定在新增時，登入者資料是否可修改
            .strCtrlEnableWorkUserName = strEnableWorkUserName
            .strCtrlEnableMarkDate = strEnableMarkDate

            ' A chosen department goes to the work-unit default when strLoadSortDepFlag is "0",
            ' with the budget unit blanked, and the other way round otherwise. Nothing is sent
            ' when the selected value is empty.
            If DDLSortDep.SelectedValue <> "" Then
                If strLoadSortDepFlag = 0 Then
                    .strCtrlDefSortWorkDepCode = DDLSortDep.SelectedValue
                    .strCtrlDefSortBgtDepCode = ""  '由於程式跑完後，會執行依系統時間指定值，因為是承辦股別的話，所以要回設為空，這樣才不會有衝突。
                Else
                    .strCtrlDefSortWorkDepCode = ""
                    .strCtrlDefSortBgtDepCode = DDLSortDep.SelectedValue
                End If
            End If


        End With

        If Not objCtrl2 Is Nothing Then
            With objCtrl2
                .SetWorkStatus = ViewState("strWorkStatus") '增加皆有的控制項
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)

                .strCtrlModFlag = strModFlag

                .SetDefYear = intDefYear
                ' objCtrl2 and objCtrl3 receive -1 instead of 0 when no acmNo1 is chosen, while
                ' objCtrl4 and objCtrl7 receive the raw value.
                .SetDefAcmNo1 = IIf(intAcmNo1 = 0, -1, intAcmNo1)

            End With
        End If

        If Not objCtrl3 Is Nothing Then
            With objCtrl3
                .SetWorkStatus = ViewState("strWorkStatus") '增加皆有的控制項
                .SetDefYear = intDefYear
                .SetDefMonth = intDefMonth
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)

                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)

                .SetDefAcmNo1 = IIf(intAcmNo1 = 0, -1, intAcmNo1)

            End With
        End If


        '傳入VisaMoney檢查，檢查現在有的核定經費總額是否可以新增一筆預付單
        With objCtrl4
            '共用控制項
            .SetWorkStatus = ViewState("strWorkStatus")  '增加皆有的控制項
            .SetDefYear = intDefYear
            .SetDefMonth = intDefMonth
            .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
            .SetDefAcmNoPrv = Val(TBAcmWordNum.ToolTip)
            .strCtrlAcmKidNum = strDefKidNum

            .strCtrlModFlag = strModFlag

            .SetDefAcmNo1 = intAcmNo1
            .intCtrlAcmWordNum = TBAcmWordNum.Text

            '目前是新請
            .strCtrlStageFlag = "1"

            If strDefNextYearFlag = "1" Then
                .bolCtrlShowNextYearFlag = True '變成新點選的項目賦予
            Else
                .bolCtrlShowNextYearFlag = False '變成新點選的項目賦予
            End If
        End With

        If objCtrl7 IsNot Nothing Then
            With objCtrl7
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Val(TBAcmWordNum.ToolTip)

                .intCtrlAcmNo1 = intAcmNo1
                .intCtrlAcpPayYear = intDefYear
                ' The pay number is looked up in actPay on every call, so when objCtrl7 is present
                ' each load and each PreRender runs this query once more.
                objCtrl7.intCtrlAcpPayNo = GetTmpPayNo(Val(TBAcmWordNum.ToolTip), intAcmNo1)
                .intCtrlAcpPayNo1 = 0

                .strCtrlMenuCode = strMenuID
                .strCtrlAtkCode = strAtkCodeForTmpPay


            End With
        End If
    End Sub


    ''' <summary>
    ''' Clamps SelectedIndex into the rows of the current page: with 5 rows, 7 becomes 4 and -1
    ''' becomes 0. Callers use it only when the grid has rows.
    ''' </summary>
    Private Sub CheckGrid1IndexValide()

        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1

        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0

        End If

    End Sub

    '重要的動能，使用頻率很高
    Private Sub CheckBtnFun()

        ' Sets Add, Edit, Delete and the approval boxes from the mode, the pass ticks of the shown
        ' record and the user level, then applies the lock date. PreRenderComplete calls it
        ' outside add and edit mode.
        Dim strAutoBid, strAutoTmpPay As String
        Dim objTmpBox As CheckBox

        objTmpBox = CType(Me.FindControl("CBAutoBid"), CheckBox)
        If Not objTmpBox Is Nothing Then
            ' When a box is missing its string stays Nothing, which VB compares as equal to "", so
            ' that option counts as unticked below.
            strAutoBid = IIf(objTmpBox.Checked = True, "1", "0")
        End If

        objTmpBox = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If Not objTmpBox Is Nothing Then
            strAutoTmpPay = IIf(objTmpBox.Checked = True, "1", "0")
        End If


        '應該改成依照幾個表單所連動而來的設計
        Select Case strModFlag

            ' Mode "2" enables all three buttons here; the level and lock-date checks below can
            ' still turn Edit and Delete off.
            Case "2"  '單位承辦

                BtnAdd.Enabled = True
                BtnEdit.Enabled = True
                BtnDelete.Enabled = True

            ' Mode "3": an accounting pass locks the secretary box and Edit/Delete.
            Case "3"  '主管

                If CBAccPassFlag.Checked = True Then
                    CBSecrearyFlag.Enabled = False
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                Else
                    CBSecrearyFlag.Enabled = True
                    BtnEdit.Enabled = True
                    BtnDelete.Enabled = True

                End If

            ' Mode "5": either an accounting pass or a secretary pass locks the unit box and
            ' Edit/Delete.
            Case "5"  '會計室

                If CBAccPassFlag.Checked = True Or CBSecrearyFlag.Checked = True Then
                    CBAcmUnitPassFlag.Enabled = False
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                Else
                    CBAcmUnitPassFlag.Enabled = True
                    BtnEdit.Enabled = True
                    BtnDelete.Enabled = True
                End If
            ' Other modes: any of the three passes locks Edit and Delete.
            Case Else

                If CBAccPassFlag.Checked = False And CBSecrearyFlag.Checked = False Then
                    If CBAcmUnitPassFlag.Checked = True Then
                        BtnEdit.Enabled = False
                        BtnDelete.Enabled = False
                    Else
                        BtnEdit.Enabled = True
                        BtnDelete.Enabled = True
                    End If

                Else
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                End If

        End Select

        ' The level string is compared as a number. Levels above 2 get the restrictions below,
        ' while levels 1 and 2 get Add, Edit and Delete back whatever the mode rules decided.
        If strDefUserLevel > 2 Or strDefUserLevel = "" Then

            ' Without a valid selection on the current page, Edit and Delete are disabled.
            If DataGrid1.SelectedIndex >= 0 And DataGrid1.SelectedIndex < DataGrid1.Items.Count Then
                ' A positive value in cell 10 or cell 11 of the selected row locks Edit, Delete
                ' and the accounting and unit boxes, unless one of the automatic options exempts
                ' it.
                If Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(10).Text) > 0 OrElse _
                    Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(11).Text) > 0 Then

                    ' And binds tighter than Or, so the lock is skipped when auto-bid is ticked
                    ' and cell 11 is 0, or whenever auto temporary pay is ticked. Example:
                    ' auto-bid ticked, cell 10 = 3, cell 11 = 0 stays editable; the same row with
                    ' cell 11 = 1 and no auto temporary pay is locked.
                    If strAutoBid = "1" And Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(11).Text) = 0 Or strAutoTmpPay = "1" Then
                        '自動開標或自動暫付的資料不鎖定，審核所設定的照舊
                    Else
                        BtnDelete.Enabled = False
                        BtnEdit.Enabled = False
                        CBAccPassFlag.Enabled = False
                        CBAcmUnitPassFlag.Enabled = False
                    End If

                End If
            Else
                BtnEdit.Enabled = False
                BtnDelete.Enabled = False
            End If
        Else
            BtnAdd.Enabled = True
            BtnEdit.Enabled = True
            BtnDelete.Enabled = True
        End If

        ' The lock-date check runs last. It receives the user level, the mark date, the session
        ' lock date and the Edit and Delete buttons.
        Call DB.Base.BIZ.BaseBiz.CheckLockDate(strDefUserLevel, TBAcmMarkDate.Text, strLockDate, BtnEdit, BtnDelete)

    End Sub


    ''' <summary>
    ''' Loads one main record by acmNo or word number for the session year and shows it through
    ''' ShowGridSelectData. When nothing matches, the header fields are cleared, which empties the
    ''' tooltip acmNo, and the accounting box is disabled.
    ''' </summary>
    Private Sub GetCurrentData(Optional ByVal parAcmNo As Integer = -1,
                                Optional ByVal parAcmWordNum As String = Nothing,
                                Optional ByVal parWhereTxt As String = Nothing,
                                Optional ByVal parOrderTxt As String = Nothing)

        Dim tmpDT As New Data.DataTable

        tmpDT = DB.BaseSql.DAT.BaseAct.GetAllActMainDT(intDefYear, Nothing, Nothing, parAcmNo, parAcmWordNum,
                                                  "1", Nothing, Nothing, Nothing, Nothing, Nothing, -1, Nothing, Nothing, -1, Nothing, Nothing, parOrderTxt, _
                                                  1, strDefBaseKidNum, Nothing, "1", "1")

        If tmpDT.Rows.Count > 0 Then
            Call ShowGridSelectData(tmpDT.Rows(0)) '由於這邊主要用在下面軟體工廠寫法，所以存到程式的變數中即可

        Else
            TBAcmWordNum.Text = ""
            TBAcmWordNum.ToolTip = ""
            TBWordSubNum.Text = ""
            TBAcmMarkDate.Text = ""
            TBAcmMoney.Text = ""

            CBAccPassFlag.Enabled = False
        End If

        tmpDT.Dispose()

        tmpDT = Nothing

    End Sub

    ''' <summary>
    ''' Reloads the grid rows with the current department, month and TBFindSql filter, finds the
    ''' wanted record in the sorted view, and binds DataGrid1 on the page that holds it.
    ''' </summary>
    Private Sub MoveToCurrentData(Optional ByVal parAcmNo As Integer = -1,
                                  Optional ByVal parAcmWordNum As String = Nothing,
                                  Optional ByVal parWhereTxt As String = Nothing,
                                  Optional ByVal parOrderTxt As String = Nothing)

        Dim tmpDT As New Data.DataTable
        Dim intfound As Integer

        ' The department goes to the work-unit or budget-unit argument according to
        ' strLoadSortDepFlag, matching BindGrid1Data.
        If strLoadSortDepFlag = 0 Then
            tmpDT = LoadGrid1Data(, , ,
                                      DDLSortMonth.SelectedValue,
                                      DDLSortDep.SelectedValue, Nothing, Nothing, FrmSearch.FindWhere(TBFindSql.Value), Nothing)

        Else
            tmpDT = LoadGrid1Data(, , ,
                                      DDLSortMonth.SelectedValue,
                                      Nothing, DDLSortDep.SelectedValue, Nothing, FrmSearch.FindWhere(TBFindSql.Value), Nothing)

        End If

        ' An acmNo is searched with the view sorted by acmNo descending. Otherwise the part of
        ' parAcmWordNum before the first "-" is searched in acmWordNum, so W-2 looks for W.
        If parAcmNo > 0 Then
            tmpDT.DefaultView.Sort = "acmNo Desc "
            intfound = tmpDT.DefaultView.Find(parAcmNo)
        ElseIf parAcmWordNum <> Nothing Then

            Dim tmpary As String() = parAcmWordNum.Split(New Char() {"-"c})

            tmpDT.DefaultView.Sort = "acmWordNum Desc "
            intfound = tmpDT.DefaultView.Find(tmpary(0))

        End If

        ' Binding a DataTable uses its DefaultView, whose sort was set above, so the found
        ' position matches the displayed order. Position 23 with PageSize 10 gives page index 2
        ' and row 3.
        If intfound > -1 Then
            With DataGrid1
                .DataSource = tmpDT
                .SelectedIndex = intfound Mod DataGrid1.PageSize
                .CurrentPageIndex = intfound \ DataGrid1.PageSize
                .DataBind()
            End With
        Else
            ' A record outside the current filters is not found, and the grid keeps its earlier
            ' binding.
            ToolsFun.WebMsgFun.Show("來源資料被過濾，無法移到該筆資料。")
        End If


    End Sub


    ''' <summary>
    ''' Copies the record's header fields onto the page. The numeric acmNo is kept in
    ''' TBAcmWordNum.ToolTip, where the other routines read the current record key; the word number
    ''' is display and search text.
    ''' </summary>
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)

        TBAcmWordNum.Text = parRow("acmWordNum") & ""
        TBAcmWordNum.ToolTip = parRow("acmNo") & ""

        TBWordSubNum.Text = parRow("acmWordNumSubNo") & ""
        TBAcmMarkDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(parRow("acmMarkDate") & "")
        ' Money goes through Val first, so an empty or non-numeric value shows as 0.
        TBAcmMoney.Text = Format(Val(parRow("acmMoney") & ""), "#,0")

    End Sub

    ''' <summary>
    ''' Switches the page into add/edit mode. Only Save and Cancel stay active, and the filters and
    ''' print are disabled. AutoPostBack is turned off on the approval boxes so ticking one does not
    ''' run its pass handler before Save, and only the mode's own approval box is enabled. The
    ''' current page and row are stored so DataGrid1_SelectedIndexChanged can hold the selection.
    ''' </summary>
    Private Sub BtnAddStatus()

        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False

        BtnSave.Enabled = True
        BtnCancel.Enabled = True

        BtnSearch.Enabled = False

        BtnPrint.Enabled = False
        BtnPrint1.Disabled = True

        CBAccPassFlag.AutoPostBack = False
        CBSecrearyFlag.AutoPostBack = False
        CBAcmUnitPassFlag.AutoPostBack = False


        Select Case strModFlag
            Case "2"
                CBAccPassFlag.Enabled = True   '先都可處理
                CBSecrearyFlag.Enabled = False '主管
                CBAcmUnitPassFlag.Enabled = False  '單位會計
                ' With AutoPassByModify "1", mode "2" opens the form with the accounting pass
                ' ticked.
                If strAutoPassByModify = "1" Then CBAccPassFlag.Checked = True

            Case "3"
                CBAccPassFlag.Enabled = False   '先都可處理
                CBSecrearyFlag.Enabled = True   '主管    
                CBAcmUnitPassFlag.Enabled = False  '單位會計

            Case "5"
                CBAccPassFlag.Enabled = False   '先都可處理
                CBSecrearyFlag.Enabled = False  '主管  
                CBAcmUnitPassFlag.Enabled = True   '單位會計

            Case Else
                CBAccPassFlag.Enabled = False   '先都可處理
                CBSecrearyFlag.Enabled = False  '主管  
                CBAcmUnitPassFlag.Enabled = False  '單位會計
        End Select

        ' The option checkboxes are editable only in this mode; BtnSaveStatus locks them again.
        Dim objTmpCB As CheckBox
        objTmpCB = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Enabled = True
        End If

        objTmpCB = CType(Me.FindControl("CBSeparateFlag"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Enabled = True
        End If

        objTmpCB = CType(Me.FindControl("CBEPayment"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Enabled = True
        End If

        objTmpCB = CType(Me.FindControl("CBDocFlag"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Enabled = True
        End If

        objTmpCB = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Enabled = True
        End If

        objTmpCB = CType(Me.FindControl("CBAutoBid"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Enabled = True
        End If

        DDLSortMonth.Enabled = False
        DDLSortDep.Enabled = False

        DDLSortPassFlag.Enabled = False

        GetCurrentIndex()
    End Sub

    ''' <summary>
    ''' Returns the page to browse mode, the reverse of BtnAddStatus. AutoPostBack is turned on only
    ''' for the current mode's approval box (mode 2 accounting, 3 secretary, 5 unit), so ticking it
    ''' posts back at once and runs its CheckedChanged handler.
    ''' </summary>
    Private Sub BtnSaveStatus()

        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True

        BtnSave.Enabled = False
        BtnCancel.Enabled = False

        BtnSearch.Enabled = True

        BtnPrint.Enabled = True
        BtnPrint1.Disabled = False

        CBAccPassFlag.AutoPostBack = False
        CBSecrearyFlag.AutoPostBack = False
        CBAcmUnitPassFlag.AutoPostBack = False

        Select Case strModFlag
            Case "2"
                CBAccPassFlag.Enabled = True
                CBSecrearyFlag.Enabled = False '主管
                CBAcmUnitPassFlag.Enabled = False  '單位會計

                CBAccPassFlag.AutoPostBack = True
            Case "3"
                CBAccPassFlag.Enabled = False
                CBSecrearyFlag.Enabled = True  '主管
                CBAcmUnitPassFlag.Enabled = False  '單位會計

                CBSecrearyFlag.AutoPostBack = True

            Case "5"
                CBAccPassFlag.Enabled = False
                CBSecrearyFlag.Enabled = False  '主管    
                CBAcmUnitPassFlag.Enabled = True   '單位會計

                CBAcmUnitPassFlag.AutoPostBack = True
            Case Else
                CBAccPassFlag.Enabled = False   '先都可處理
                CBSecrearyFlag.Enabled = False  '主管  
                CBAcmUnitPassFlag.Enabled = False  '單位會計
        End Select

        Dim objTmpCB As CheckBox
        objTmpCB = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Enabled = False
        End If

        objTmpCB = CType(Me.FindControl("CBSeparateFlag"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Enabled = False
        End If

        objTmpCB = CType(Me.FindControl("CBEPayment"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Enabled = False
        End If

        objTmpCB = CType(Me.FindControl("CBDocFlag"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Enabled = False
        End If

        objTmpCB = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Enabled = False
        End If

        objTmpCB = CType(Me.FindControl("CBAutoBid"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Enabled = False
        End If

        DDLSortMonth.Enabled = True
        DDLSortDep.Enabled = True
        DDLSortPassFlag.Enabled = True
    End Sub

    ''' <summary>
    ''' Clears the three pass ticks and their tooltips, the option boxes, and the pass date, money
    ''' and memo before a new entry. The header fields, including the acmNo in TBAcmWordNum.ToolTip,
    ''' are left alone because BtnAdd_Click still needs them to add an entry under the selected
    ''' record.
    ''' </summary>
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)  '新增程序

        CBAccPassFlag.Checked = False
        CBSecrearyFlag.Checked = False
        CBAcmUnitPassFlag.Checked = False
        CBAccPassFlag.ToolTip = ""
        CBSecrearyFlag.ToolTip = ""
        CBAcmUnitPassFlag.ToolTip = ""

        Dim objTmpCB As CheckBox
        Dim objTmpTB As TextBox

        objTmpCB = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = False
        End If

        objTmpCB = CType(Me.FindControl("CBSeparateFlag"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = False
        End If

        objTmpCB = CType(Me.FindControl("CBEPayment"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = False
        End If

        objTmpCB = CType(Me.FindControl("CBDocFlag"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = False
        End If

        objTmpCB = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = False
        End If

        objTmpCB = CType(Me.FindControl("CBAutoBid"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = False
        End If

        objTmpTB = CType(Me.FindControl("TBAcmPassDate"), TextBox)
        If Not objTmpTB Is Nothing Then
            objTmpTB.Text = ""
        End If

        objTmpTB = CType(Me.FindControl("TBAcmPassMoney"), TextBox)
        If Not objTmpTB Is Nothing Then
            objTmpTB.Text = ""
        End If

        objTmpTB = CType(Me.FindControl("TBAcmPassMemo"), TextBox)
        If Not objTmpTB Is Nothing Then
            objTmpTB.Text = ""
        End If


    End Sub

    ''' <summary>
    ''' Clears the header fields and the pass and option ticks. Unlike TxtClear it empties the
    ''' tooltip acmNo, and it leaves the pass tooltips and the pass date, money and memo untouched.
    ''' </summary>
    Private Sub ClearMasterData(Optional ByVal parReSetFlag As Boolean = False)
        TBAcmWordNum.Text = ""
        TBAcmWordNum.ToolTip = ""
        TBWordSubNum.Text = ""
        TBAcmMarkDate.Text = ""
        TBAcmMoney.Text = ""

        CBAccPassFlag.Checked = False
        CBSecrearyFlag.Checked = False
        CBAcmUnitPassFlag.Checked = False

        Dim objTmpCB As CheckBox

        objTmpCB = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = False
        End If

        objTmpCB = CType(Me.FindControl("CBSeparateFlag"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = False
        End If

        objTmpCB = CType(Me.FindControl("CBEPayment"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = False
        End If

        objTmpCB = CType(Me.FindControl("CBDocFlag"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = False
        End If

        objTmpCB = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = False
        End If

        objTmpCB = CType(Me.FindControl("CBAutoBid"), CheckBox)
        If Not objTmpCB Is Nothing Then
            objTmpCB.Checked = False
        End If


    End Sub

#End Region

#Region "Function"

    ''' <summary>
    ''' Adds a new acmNo1 entry under the selected record. A record must be selected (tooltip acmNo
    ''' above 0) and VerifyRule01 must allow it. The page then enters add mode and each control's
    ''' AddData runs in order. objCtrl1 goes first because its acmNo1, read right after its AddData,
    ''' is handed to objCtrl4 and objCtrl7.
    ''' </summary>
    Private Sub BtnAdd_Click(sender As Object, e As EventArgs) Handles BtnAdd.Click

        ' IsNumeric guards the tooltip, so empty or non-numeric text gives 0 and is refused below.
        Dim intPreAcmNo As Integer = IIf(IsNumeric(TBAcmWordNum.ToolTip) = True, Val(TBAcmWordNum.ToolTip), 0)
        If intPreAcmNo > 0 Then
            ' The year here comes from Sys.BusinessLayer.Info.SysSessions.default_Year, not from
            ' intDefYear.
            If Not VerifyRule01(Sys.BusinessLayer.Info.SysSessions.default_Year, intPreAcmNo) Then
                ToolsFun.WebMsgFun.Show("此筆動支不可進行再簽。原因為決標或報支階段已經有資料存在。")
                Exit Sub
            End If
        Else
            ToolsFun.WebMsgFun.Show("請點選一筆資料。")
            Exit Sub
        End If

        ViewState("strWorkStatus") = "add"
        Call TxtClear(True)

        Call GetCurrentIndex()

        Call DisableGrid1LinkBtn()

        Call BtnAddStatus()

        If strModFlag = "2" Then
            CBAccPassFlag.Checked = True  '承辦的Default是會計室
        Else
            CBAccPassFlag.Checked = False
        End If

        Dim intAcmNo1 As Integer = 0

        With objCtrl1
            .SetDefAcmNoPrv = TBAcmWordNum.ToolTip
            ' The new entry's memo is taken from cell 8 of the selected grid row.
            .strSetAcmMemo = DataGrid1.Items(DataGrid1.SelectedIndex).Cells(8).Text

            .AddData()
            intAcmNo1 = .GetAcmNo1Val
        End With

        If Not objCtrl2 Is Nothing Then
            With objCtrl2
                .SetDefAcmNo = TBAcmWordNum.ToolTip
                .AddData()
            End With
        End If

        If Not objCtrl3 Is Nothing Then
            With objCtrl3
                .AddData()
            End With
        End If

        With objCtrl4
            .SetDefAcmNo = TBAcmWordNum.ToolTip
            .SetDefAcmNo1 = intAcmNo1  '這一段在另一段也會重覆，但為了檢查在增加時呼叫GetAllActMoney

            .AddData()
        End With

        If objCtrl7 IsNot Nothing Then
            With objCtrl7

                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = TBAcmWordNum.ToolTip

                .intCtrlAcmNo1 = intAcmNo1
                .strCtrlAtkCode = strAtkCodeForTmpPay

                .intCtrlAcpPayYear = intDefYear
                ' Before its AddData, the auto-payment control gets the lowest actPay number for
                ' the new acmNo1 (see GetTmpPayNo).
                objCtrl7.intCtrlAcpPayNo = GetTmpPayNo(Val(TBAcmWordNum.ToolTip), intAcmNo1)
                .intCtrlAcpPayNo1 = 0

                .AddData()

            End With
        End If
    End Sub

    ''' <summary>
    ''' Enters edit mode for the selected row and calls EditData on each loaded control.
    ''' </summary>
    Private Sub BtnEdit_Click(sender As Object, e As EventArgs) Handles BtnEdit.Click

        Call DisableGrid1LinkBtn()

        If DataGrid1.Items.Count > 0 Then

            ' A selection outside the rows of this page is refused with a message, and the status
            ' is left unchanged.
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                ToolsFun.WebMsgFun.Show("請點選一筆資料。")
            Else
                ViewState("strWorkStatus") = "edit"
                Call BtnAddStatus()

                If Not objCtrl1 Is Nothing Then
                    objCtrl1.EditData()
                End If

                If Not objCtrl2 Is Nothing Then
                    objCtrl2.EditData()
                End If

                If Not objCtrl3 Is Nothing Then
                    objCtrl3.EditData()
                End If

                If Not objCtrl4 Is Nothing Then
                    objCtrl4.EditData()
                End If

                If objCtrl7 IsNot Nothing Then
                    objCtrl7.EditData()
                End If

            End If
        Else
            ToolsFun.WebMsgFun.Show("請點選一筆資料。")
        End If

    End Sub

    ''' <summary>
    ''' Abandons add or edit. With status "cancel", DisableGrid1LinkBtn re-enables the grid links
    ''' and BindGrid1Data queues a rebind. PreRender then reloads the selected record, because
    ''' cancel counts as a browse state. Each loaded control also gets CancelData.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click

        ViewState("strWorkStatus") = "cancel"
        Call DisableGrid1LinkBtn() '不可再讓別人點選及進入到Link中

        Call BindGrid1Data()  '取消時的顯示狀態

        Call BtnSaveStatus()

        If Not objCtrl1 Is Nothing Then
            objCtrl1.CancelData()
        End If

        If Not objCtrl2 Is Nothing Then
            objCtrl2.CancelData()
        End If

        If Not objCtrl3 Is Nothing Then
            objCtrl3.CancelData()
        End If

        If Not objCtrl4 Is Nothing Then
            objCtrl4.CancelData()
        End If
        If objCtrl7 IsNot Nothing Then
            objCtrl7.CancelData()
        End If

    End Sub

    ''' <summary>
    ''' Validates the input, then writes the add or edit through UpdateAddData or UpdateEditData. On
    ''' "N", every control is switched back with BtnAddStatus, so the form and the add or edit
    ''' status stay. On success, the saved keys are recorded for PreRender, the status becomes
    ''' "save", a rebind is queued and the page returns to browse mode.
    ''' </summary>
    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click

        Dim strChkRes As String

        '不可再讓別人點選及進入到Link中
        Call DisableGrid1LinkBtn()

        ' CheckAllInputData may also copy objCtrl4's total into objCtrl1's money before anything
        ' is written.
        strChkRes = CheckAllInputData()
        If strChkRes = "OK" Then

            If ViewState("strWorkStatus") = "edit" Then
                If UpdateEditData() = "N" Then

                    If Not objCtrl1 Is Nothing Then
                        objCtrl1.BtnAddStatus()
                    End If

                    If Not objCtrl2 Is Nothing Then
                        objCtrl2.BtnAddStatus()
                    End If

                    If Not objCtrl3 Is Nothing Then
                        objCtrl3.BtnAddStatus()
                    End If

                    If Not objCtrl4 Is Nothing Then
                        objCtrl4.BtnAddStatus()
                    End If

                    If objCtrl7 IsNot Nothing Then
                        objCtrl7.BtnAddStatus()
                    End If

                    Exit Sub
                Else
                    ' These fields live only for this request; PreRender and LoadGrid1Data use
                    ' them to show and reselect the saved entry.
                    intAddAcmYear = intDefYear
                    intAddAcmNo = TBAcmWordNum.ToolTip
                    strLoadAddMe = TBAcmWordNum.Text
                    intAddAcmNo1 = objCtrl1.GetAcmNo1Val

                    objCtrl4.ClearVSOutlayDT() 'acpPayNo
                End If

            ElseIf ViewState("strWorkStatus") = "add" Then


                If UpdateAddData() = "N" Then

                    If Not objCtrl1 Is Nothing Then
                        objCtrl1.BtnAddStatus()
                    End If

                    If Not objCtrl2 Is Nothing Then
                        objCtrl2.BtnAddStatus()
                    End If

                    If Not objCtrl3 Is Nothing Then
                        objCtrl3.BtnAddStatus()
                    End If

                    If Not objCtrl4 Is Nothing Then
                        objCtrl4.BtnAddStatus()
                    End If

                    If objCtrl7 IsNot Nothing Then
                        objCtrl7.BtnAddStatus()
                    End If

                    Exit Sub
                Else
                    intAddAcmYear = intDefYear
                    intAddAcmNo = TBAcmWordNum.ToolTip
                    strLoadAddMe = TBAcmWordNum.Text  '此段主要在增加後能讓UC計算其該項目的數字
                    intAddAcmNo1 = objCtrl1.GetAcmNo1Val

                    Call ClearGrid1Index() '增加時將其指到空，如果不是清掉才會只是一筆，資料才不會跑page到0index
                End If

            End If

            ViewState("strWorkStatus") = "save"

            '聯動多個控制項，這樣設定會比較簡單而不會產生認知的錯誤，如果只處理其中需要的控制項，則我們便無法知道哪些控制項還在開啓，
            '應該存入ViewState更新時需要的資料，擺入遺失控制項時，判斷不要去執行因檢查出遺失控制項而進行的動作
            Call BindGrid1Data()

            Call BtnSaveStatus()

        Else
            ' A validation message is shown, nothing is written, and the page stays in its current
            ' mode.
            ToolsFun.WebMsgFun.Show(strChkRes)
        End If

    End Sub

    ''' <summary>
    ''' Deletes the selected entry and queues a rebind. If it was the only row on a later page, the
    ''' page index steps back by one: the single row on page index 2 leads to page index 1.
    ''' </summary>
    Private Sub BtnDelete_Click(sender As Object, e As EventArgs) Handles BtnDelete.Click

        If DataGrid1.Items.Count > 0 Then

            ViewState("strWorkStatus") = "Delete"

            Call UpdateDeleteData()
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If

            BindGrid1Data()

            ViewState("strWorkStatus") = ""
        Else
            ToolsFun.WebMsgFun.Show("無資料可刪除")
        End If

    End Sub

    ''' <summary>
    ''' Resets the department and month filters to their first item and the pass filter to its last,
    ''' sets status "search", and returns the grid to page 0 with no selection. PreRender then
    ''' reloads the grid and selects the first row. The button's client click also calls
    ''' fnCallSearchDialog().
    ''' </summary>
    Private Sub BtnSearch_Click(sender As Object, e As EventArgs) Handles BtnSearch.Click
        DDLSortDep.SelectedIndex = 0
        DDLSortMonth.SelectedIndex = 0

        DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1

        ViewState("strWorkStatus") = "search"
        ClearGrid1Index()

    End Sub

    Private Sub BtnPrint_Click(sender As Object, e As EventArgs) Handles BtnPrint.Click
    End Sub

#End Region

#Region " Working Sub Function "

    '將Grid中的Linkbtn全部Disable
    Private Sub DisableGrid1LinkBtn()

        ' Enables each row's cell-0 link in browse states and disables it in add, edit and search,
        ' so no row can be picked while a form is open or a search is pending. Cell 0 must hold a
        ' LinkButton as its first control.
        Dim intTmp As Integer

        With DataGrid1
            For intTmp = 0 To .Items.Count - 1
                If ViewState("strWorkStatus") <> "add" And ViewState("strWorkStatus") <> "edit" And ViewState("strWorkStatus") <> "search" Then
                    CType(.Items(intTmp).Cells(0).Controls(0), LinkButton).Enabled = True
                Else
                    CType(.Items(intTmp).Cells(0).Controls(0), LinkButton).Enabled = False

                End If
            Next
        End With

    End Sub

    ''' <summary>
    ''' Loads the grid rows and assigns them as DataGrid1's data source without binding; BindFlag
    ''' makes PreRender bind once. The department always comes from DDLSortDep and goes to the
    ''' work-unit or budget-unit argument according to strLoadSortDepFlag.
    ''' </summary>
    Private Sub BindGrid1Data(Optional ByVal parAcmNo As Integer = -1,
                            Optional ByVal parAcmWordNum As String = Nothing,
                            Optional ByVal parSMonth As Integer = Nothing,
                            Optional ByVal parEMonth As Integer = Nothing,
                            Optional ByVal parWorkUnitNo As String = Nothing,
                            Optional ByVal parBgtUnitNo As String = Nothing,
                            Optional ByVal parField As String = Nothing,
                            Optional ByVal parWhereTxt As String = Nothing,
                            Optional ByVal parOrderTxt As String = Nothing)

        Dim tmpDT As DataTable

        If strLoadSortDepFlag = 0 Then
            ' An Integer parEMonth of 0 (Nothing) means no end month was given, so DDLSortMonth's
            ' value is used.
            tmpDT = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth,
                                  IIf(parEMonth <> Nothing, parEMonth, DDLSortMonth.SelectedValue),
                                  DDLSortDep.SelectedValue, Nothing, parField, parWhereTxt, parOrderTxt)
        Else
            tmpDT = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth,
                                  IIf(parEMonth <> Nothing, parEMonth, DDLSortMonth.SelectedValue),
                                  Nothing, DDLSortDep.SelectedValue, parField, parWhereTxt, parOrderTxt)
        End If


        DataGrid1.DataSource = tmpDT

        BindFlag = True

    End Sub

    ''' <summary>
    ''' Builds the extra WHERE text for the grid and returns the matching main records for the
    ''' session year, updating the record-count label. Conditions are appended as " And ..."
    ''' fragments, and string values are quoted with embedded single quotes doubled.
    ''' </summary>
    Private Function LoadGrid1Data(Optional ByVal parAcmNo As Integer = -1,
                            Optional ByVal parAcmWordNum As String = Nothing,
                            Optional ByVal parSMonth As Integer = Nothing,
                            Optional ByVal parEMonth As Integer = Nothing,
                            Optional ByVal parWorkUnitNo As String = Nothing,
                            Optional ByVal parBgtUnitNo As String = Nothing,
                            Optional ByVal parField As String = Nothing,
                            Optional ByVal parWhereTxt As String = Nothing,
                            Optional ByVal parOrderTxt As String = Nothing) As DataTable

        ' A word number in the query string overrides the filters. The month list is cleared and
        ' the pass filter moves to its last item, and in modes 2 and 3 the department is cleared
        ' too, so the record is listed whatever the dropdowns showed.
        If strAcmWordNum <> "" Then
            DDLSortMonth.SelectedIndex = -1
            DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1
            parSMonth = Nothing
            parEMonth = Nothing

            If strModFlag = "2" Or strModFlag = "3" Then
                DDLSortDep.SelectedIndex = -1
                parWorkUnitNo = Nothing
                parBgtUnitNo = Nothing
            End If

        End If

        Dim tmpDT As DataTable
        Dim strWhereTxt As String = ""


        '##WorkUserNo
        If intHisListFlag = 9 Then
            ' HisListFlag 9 limits rows to the current user: by employee number when the session
            ' has one, otherwise by the work-user column compared with the user name.
            If strDefUserNo <> Nothing Then
                strWhereTxt = strWhereTxt & " And M.acmEmpNo='" & Replace(strDefUserNo, "'", "''") & "'"
            Else
                strWhereTxt = strWhereTxt & " And M.acmWorkUserNo='" & Replace(strDefUserName, "'", "''") & "'"
            End If

        End If

        ' HisListFlag 2 limits rows to the session's team code.
        If intHisListFlag = 2 Then
            strWhereTxt = strWhereTxt & " And M.acmTeaCode='" & Replace(strDefTeamNo, "'", "''") & "'"
        End If

        '--##在承辦審核時，先判斷是否
        If strModFlag = "2" Then

            ' In mode 2 with ShowNotUnitPass "0", only records with a unit pass are listed.
            If strShowNotUnitPass = "0" Then
                strWhereTxt = strWhereTxt & "  And IsNull(M.acmUnitPassFlag,'0')='1' "  ' 20090328 原來於會計室審核後會從名單中杯拿掉
            End If

        End If

        ' Pass filter "0" keeps records where at least one actMain1 entry of the same acmYear and
        ' acmNo lacks the pass (the minimum flag is 0). "1" keeps records where at least one has
        ' it (the maximum is 1), and any other value adds nothing. The flag is acmPassFlag in mode
        ' 2, acmProdAssFlag in mode 3 and acmUnitPassFlag otherwise. Entries flagged 1 and 0 give
        ' Min 0 and Max 1, so such a record appears under both choices.
        Select Case DDLSortPassFlag.SelectedValue
            Case "0"
                '此SELECT CASE所顯示的目地，只是顯示該段時間的資料，而不會受後續所續審結果而改變，如果只要顯示後續動作，則應該先顯示新請
                If strModFlag = "2" Then '承辦審核
                    '結論為修正後，凡是會計室有審核過的就不可被編輯
                    strWhereTxt = strWhereTxt & " And (IsNull((Select Min(IsNull(acmPassFlag,'0')) From actMain1 M1D Where M1D.acmYear= M.acmYear And M1D.acmNo= M.acmNo ), '0')='0')  "

                    '這裡一定要直接從主要表定來找，不可從同案承辦中的最小限制，才不會有人在新請不給通過，而編輯後又通過，而會破壞到原來新請的級別
                ElseIf strModFlag = "3" Then '主管審核

                    ' In mode 3 the minimum flag from actMainProd is compared with the selected
                    ' value itself.
                    strWhereTxt = strWhereTxt & " And (IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo),'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "')"

                ElseIf strModFlag = "5" Then '單位會計

                    strWhereTxt = strWhereTxt & " And (IsNull((Select Min(IsNull(acmUnitPassFlag,'0')) From actMain1 M1D Where M1D.acmYear= M.acmYear And M1D.acmNo= M.acmNo ), '0')='0')  "

                Else
                    strWhereTxt = strWhereTxt & " And (IsNull((Select Min(IsNull(acmUnitPassFlag,'0')) From actMain1 M1D Where M1D.acmYear= M.acmYear And M1D.acmNo= M.acmNo ), '0')='0')  "

                End If


            Case "1"
                '此SELECT CASE所顯示的目地，只是顯示該段時間的資料，而不會受後續所續審結果而改變，如果只要顯示後續動作，則應該先顯示新請
                If strModFlag = "2" Then '承辦審核
                    '結論為修正後，凡是會計室有審核過的就不可被編輯
                    strWhereTxt = strWhereTxt & " And (IsNull((Select Max(IsNull(acmPassFlag,'0')) From actMain1 M1D Where M1D.acmYear= M.acmYear And M1D.acmNo= M.acmNo ), '0')='1')  "

                ElseIf strModFlag = "3" Then '主管審核

                    strWhereTxt = strWhereTxt & " And (IsNull((Select Max(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo),'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "')"

                ElseIf strModFlag = "5" Then '單位會計

                    strWhereTxt = strWhereTxt & " And (IsNull((Select Max(IsNull(acmUnitPassFlag,'0')) From actMain1 M1D Where M1D.acmYear= M.acmYear And M1D.acmNo= M.acmNo ), '0')='1')  "

                Else

                    strWhereTxt = strWhereTxt & " And (IsNull((Select Max(IsNull(acmUnitPassFlag,'0')) From actMain1 M1D Where M1D.acmYear= M.acmYear And M1D.acmNo= M.acmNo ), '0')='1')  "

                End If
        End Select

        ' The query-string word number is added to the caller's WHERE text, followed by the search
        ' dialog's condition from FrmSearch.FindWhere(TBFindSql.Value).
        If strAcmWordNum <> "" Then
            parWhereTxt = parWhereTxt & " And M.acmWordNum='" & Replace(strAcmWordNum, "'", "''") & "'"
        End If

        strWhereTxt = strWhereTxt & parWhereTxt & FrmSearch.FindWhere(TBFindSql.Value)

        ' After a save in this request, an Or clause for the saved word number within the selected
        ' department lets the new entry appear even when the other conditions would exclude it.
        ' The department column depends on strLoadSortDepFlag: the assignment work unit falling
        ' back to the record's work unit, or else the budget unit falling back to the work unit.
        If strLoadAddMe <> "" Then  '增加后，不過濾而只顯示增加的那一筆
            If strLoadSortDepFlag = 0 Then
                strWhereTxt = strWhereTxt & " Or ( M.acmWordNum='" & Replace(strLoadAddMe, "'", "''") _
                    & "' And IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo)='" & Replace(DDLSortDep.SelectedValue, "'", "''") & "' ) " & vbCrLf
            Else
                strWhereTxt = strWhereTxt & " Or ( M.acmWordNum='" & Replace(strLoadAddMe, "'", "''") _
                    & "' And IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)='" & Replace(DDLSortDep.SelectedValue, "'", "''") & "' ) " & vbCrLf
            End If
        End If

        If strDefBgtKind <> "" Then
            strWhereTxt = strWhereTxt & " And IsNull(M.acmBgtKind,'0')='" & Replace(strDefBgtKind, "'", "''") & "'" & vbCrLf
        End If

        '20070215  改成只顯示主要資料和再簽資料
        tmpDT = DB.BaseSql.DAT.BaseAct.GetAllActMainDT(intDefYear, Nothing, Nothing, parAcmNo, parAcmWordNum,
                               "1", parSMonth, DDLSortMonth.SelectedValue, Nothing, parWorkUnitNo, parBgtUnitNo, -1, Nothing, Nothing, -1, parField, strWhereTxt, parOrderTxt, _
                               1, strDefBaseKidNum, Nothing, "1", "1")


        ' Row count with thousands separators, e.g. 1234 rows show as 1,234.
        LBRecordCnt.Text = Format(tmpDT.Rows.Count, "#,0")

        Return tmpDT

    End Function

#End Region

#Region " DataGrid1 Function  "
    ''' <summary>
    ''' Makes the pager row's cell span 9 columns.
    ''' </summary>
    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated

        If e.Item.ItemType = ListItemType.Pager Then
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 9)
        End If

    End Sub

    'VS 另外產生的宣告會不可使用，必須使用Grid來掛載，因為使用了Designer
    Protected Sub DataGrid1_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound

        ' Data rows have cell 3 passed through WDateToCDate before display; header, footer and
        ' pager rows are left alone.
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
            e.Item.Cells(3).Text = DB.Base.BIZ.BaseBiz.WDateToCDate(e.Item.Cells(3).Text)
        End If

    End Sub

    ''' <summary>
    ''' While a form is open or a search is pending, the grid keeps the row stored by
    ''' GetCurrentIndex and undoes the user's click.
    ''' </summary>
    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

        If (ViewState("strWorkStatus") = "add" Or ViewState("strWorkStatus") = "edit" Or ViewState("strWorkStatus") = "search") Then
            DataGrid1.SelectedIndex = ViewState("intRecNo")
        End If

    End Sub

    ''' <summary>
    ''' Paging is ignored in add, edit and search; otherwise the new page index is set and a rebind
    ''' queued.
    ''' </summary>
    Protected Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged

        If ViewState("strWorkStatus") <> "add" And ViewState("strWorkStatus") <> "edit" And ViewState("strWorkStatus") <> "search" Then
            DataGrid1.CurrentPageIndex = e.NewPageIndex

            BindGrid1Data()
        End If

    End Sub

    ''' <summary>
    ''' Stores the current page and row in ViewState, so DataGrid1_SelectedIndexChanged can restore
    ''' the row while a form is open.
    ''' </summary>
    Private Sub GetCurrentIndex()

        ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        ViewState("intRecNo") = DataGrid1.SelectedIndex

    End Sub

    ''' <summary>
    ''' Page 0 with no selection; PreRender's CheckGrid1IndexValide then selects the first row when
    ''' the grid has rows.
    ''' </summary>
    Private Sub ClearGrid1Index()

        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1

    End Sub

#End Region

#Region " 檢查是否該筆動支可進行再簽"

    ''' <summary>
    ''' 檢查是否有決標或報支階段且再簽次號不為 0 的資料，若有即不可進行再簽
    ''' 
    ''' </summary>
    ''' <param name="acmYear"></param>
    ''' <param name="acmNo"></param>
    ''' <returns>
    ''' False 為有，不可進行再簽
    ''' True 為無，可進行再簽
    ''' </returns>
    ''' <remarks></remarks>
    Private Function VerifyRule01(acmYear As Short, acmNo As Integer)

        ' The query text names actVisa2 and actPayVisa rows with acmNo1=0, and @acmYear and @acmNo
        ' are bound through DBParam.
        Dim script As New TM.Controller.SQLScript("檢查是否有決標或報支階段且再簽次號不為 0 的資料，若有即不可進行再簽")
        script.SQL = "SELECT ISNULL(SUM(CNT),0) FROM ("
        script.SQL = vbTab & "("
        script.SQL = vbTab & "SELECT COUNT(*) AS 'CNT'"
        script.SQL = vbTab & "FROM actVisa2"
        script.SQL = vbTab & "WHERE acmNo1=0"
        script.SQL = vbTab & "AND acmYear=@acmYear"
        script.SQL = vbTab & "AND acmNo=@acmNo"
        script.SQL = vbTab & ")"
        script.SQL = "UNION ALL"
        script.SQL = vbTab & "("
        script.SQL = vbTab & "SELECT COUNT(*) AS 'CNT'"
        script.SQL = vbTab & "FROM actPayVisa"
        script.SQL = vbTab & "WHERE acmNo1=0"
        script.SQL = vbTab & "AND acmYear=@acmYear"
        script.SQL = vbTab & "AND acmNo=@acmNo"
        script.SQL = vbTab & ")"
        script.SQL = ")tb"

        Dim param As New TM.Controller.DBParam
        param.Add("@acmYear", acmYear)
        param.Add("@acmNo", acmNo)

        Dim dt As DataTable = TM.Controller.CtrlDB.ExecQuery(script, param)

        ' The first cell of the first result row is parsed as an integer; any value above 0
        ' returns False and refuses the new entry.
        If Integer.Parse(dt.Rows(0)(0).ToString) > 0 Then
            Return False
        End If


        Return True

    End Function


#End Region

#Region " Insert/Update Act1Data By strWorkStatus "

    ''' <summary>
    ''' Returns "OK" or the error text. Only a badly formatted mark date is an error; an empty date
    ''' passes. Separately, objCtrl1's money is replaced by objCtrl4's total whenever the two
    ''' differ, so the amount then saved matches objCtrl4's total.
    ''' </summary>
    Private Function CheckAllInputData()

        Dim strTmp As String = Nothing
        Dim bolChk As Boolean = False

        If Trim(TBAcmMarkDate.Text) <> "" Then
            '20060830 檢查日期格式
            If ToolsFun.WebDateFun.StrToDate(TBAcmMarkDate.Text) Is Nothing Then
                ' strTmp starts as Nothing, which VB treats as equal to "". The first message
                ' therefore gets no leading line break, and an untouched Nothing still turns into
                ' "OK" below.
                If strTmp <> "" Then
                    strTmp = strTmp & vbCrLf
                End If
                strTmp = strTmp & "請示日期日期格式錯誤。"
            End If

        End If

        If objCtrl1.GetAcmMoney = objCtrl4.GetAllActVisaMoney Then
            bolChk = True
        Else
            objCtrl1.setAcmMoney = objCtrl4.GetAllActVisaMoney
        End If

        If strTmp = "" Then
            strTmp = "OK"
        End If

        Return strTmp
    End Function

    ''' <summary>
    ''' Deletes the selected acmNo1 entry from every loaded control, together with its automatic bid
    ''' and temporary-pay data, in one transaction on a single connection that is committed only
    ''' after all steps. Returns "Y", or shows the error and returns "N".
    ''' </summary>
    Private Function UpdateDeleteData() As String

        Dim strRetVal As String
        Dim conn As SqlConnection = MsDbFun.NewConn()
        conn.Open()
        Dim myCmd As SqlCommand = conn.CreateCommand
        myCmd.CommandType = CommandType.Text
        Dim stTran As SqlTransaction = conn.BeginTransaction '在開始的時候，就要先建立個trasenction
        myCmd.Connection = conn
        myCmd.Transaction = stTran

        Dim intNewPayNo As Integer      '儲存新建生成的再簽動支數字

        Try
            '刪除非核銷內容的資料
            If Not objCtrl1 Is Nothing Then
                ' Each control deletes its own rows through the shared transaction. The order is
                ' objCtrl1 to objCtrl4, then the automatic data, then objCtrl7.
                objCtrl1.DeleteData(, stTran)
            End If

            If Not objCtrl2 Is Nothing Then
                objCtrl2.DeleteData(, stTran)
            End If

            If Not objCtrl3 Is Nothing Then
                objCtrl3.DeleteData(, stTran)
            End If

            If Not objCtrl4 Is Nothing Then
                objCtrl4.DeleteData(, stTran)
            End If

            '產生新的再簽動支資料，並傳回動支項目
            Dim chkBox As CheckBox
            Dim BidFlag As Integer = 0

            ' Auto-bid data is deleted whenever the CBAutoBid box exists on the page, ticked or
            ' not.
            chkBox = CType(Me.FindControl("CBAutoBid"), CheckBox)
            If Not chkBox Is Nothing Then
                DB.BaseSql.DAT.BaseBidMDL.DeleteAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), objCtrl1.GetAcmNo1Val, myCmd, stTran, conn)

                BidFlag = 1
            End If

            '設定一個動支項目，以便於之後能有一個目標得以刪除掉核銷動支資料
            Dim intTmpNewAcmNo1 As Integer
            intTmpNewAcmNo1 = objCtrl1.GetAcmNo1Val

            chkBox = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
            If Not chkBox Is Nothing Then  '未來如果有愈來愈多資料，似乎將資料置入資料庫中，而動態關閉與開啟UC，是更好的選擇

                intNewPayNo = 0
                ' The existing automatic temporary-pay number for this acmNo1 is used. If none is
                ' found (0), a new number is taken, so DeleteAutoTempPay and objCtrl7 both receive
                ' a pay number.
                intNewPayNo = DB.BaseSql.DAT.BasePayVal.GetAutoTmpPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, intTmpNewAcmNo1, myCmd, stTran, conn)
                If intNewPayNo = 0 Then
                    intNewPayNo = DB.BaseSql.DAT.BasePayVal.GetNewPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, myCmd, stTran, conn)
                End If
                DB.BaseSql.DAT.BasePayMDL.DeleteAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), intTmpNewAcmNo1, intNewPayNo, myCmd, stTran, conn) '刪除資料時也要刪除自動動支
            End If

            '刪除核銷 與 購案分攤資料
            If Not objCtrl7 Is Nothing Then
                ' objCtrl7 gets the pay number and acmNo1 worked out above before it deletes, so
                ' its rows match the same entry.
                With objCtrl7
                    .intCtrlAcpPayNo = intNewPayNo
                    .intCtrlAcmNo1 = intTmpNewAcmNo1

                    .DeleteData(, stTran)
                End With
            End If

            '重複執行SQL 敘述 
            stTran.Commit()

            strRetVal = "Y"

        Catch compException As Exception
            ' set its response accordingly.
            ToolsFun.WebMsgFun.Show(compException.Message)

            strRetVal = "N"
        Finally

            ' The command, connection and its close run in Finally, so they happen whether or not
            ' an error occurred.
            myCmd.Dispose()
            ' 一定要接來將資料連線建立關閉掉。
            conn.Close()
            conn.Dispose()
        End Try

        Return strRetVal

    End Function


    ''' <summary>
    ''' Saves an edited entry in one transaction: each control's SaveData, the work-unit money
    ''' check, then the automatic bid and temporary-pay rows, which are deleted and recreated from
    ''' the checkboxes. The mode's pass routine and UpdateAcmReadyFlag run only after the commit.
    ''' The pass routines use their own connection and show their own errors, so a failure there
    ''' does not undo the save.
    ''' </summary>
    Private Function UpdateEditData() As String

        Dim strRetVal As String
        Dim conn As SqlConnection = MsDbFun.NewConn()
        conn.Open()
        Dim myCmd As SqlCommand = conn.CreateCommand
        myCmd.CommandType = CommandType.Text
        Dim stTran As SqlTransaction = conn.BeginTransaction '在開始的時候，就要先建立個trasenction
        myCmd.Connection = conn
        myCmd.Transaction = stTran

        Dim intNewPayNo As Integer      '儲存新建生成的再簽動支數字

        Try

            If Not objCtrl1 Is Nothing Then
                objCtrl1.SaveData(, stTran)
            End If

            If Not objCtrl2 Is Nothing Then
                objCtrl2.SaveData(, stTran)
            End If

            If Not objCtrl3 Is Nothing Then
                objCtrl3.SaveData(, stTran)
            End If

            If Not objCtrl4 Is Nothing Then
                objCtrl4.SaveData(, stTran)
            End If
            ' ChkWorkDepMoney runs inside the same transaction with the word number and objCtrl1's
            ' work unit. If it raises an exception, the Catch returns "N" without committing.
            DB.BaseSql.DAT.BasicActFun.ChkWorkDepMoney(intDefYear, TBAcmWordNum.Text, objCtrl1.GetAcmWorkUnitNo, conn, myCmd, stTran)

            '設定一個動支項目，以便於之後能有一個目標得以刪除掉核銷動支資料
            Dim intTmpNewAcmNo1 As Integer = 0

            Dim BidFlag As Integer = 0
            Dim chkBox As CheckBox
            chkBox = CType(Me.FindControl("CBAutoBid"), CheckBox)
            If Not chkBox Is Nothing Then
                ' Auto-bid rows are always removed first and written again only when the box is
                ' ticked, so unticking it during an edit drops them.
                DB.BaseSql.DAT.BaseBidMDL.DeleteAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), objCtrl1.GetAcmNo1Val, myCmd, stTran, conn)
                If chkBox.Checked = True Then
                    DB.BaseSql.DAT.BaseBidMDL.SaveAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), objCtrl1.GetAcmNo1Val, myCmd, stTran, conn)
                    BidFlag = 1
                End If

            End If
            '產生新的再簽動支資料，並傳回動支項目
            intTmpNewAcmNo1 = objCtrl1.GetAcmNo1Val

            chkBox = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
            If Not chkBox Is Nothing Then  '未來如果有愈來愈多資料，似乎將資料置入資料庫中，而動態關閉與開啟UC，是更好的選擇

                intNewPayNo = 0
                ' The existing pay number survives the edit: its rows are deleted and then saved
                ' again under the same number when the box is ticked, or under a new number if
                ' there was none. Unticked, objCtrl7 receives 0.
                intNewPayNo = DB.BaseSql.DAT.BasePayVal.GetAutoTmpPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, intTmpNewAcmNo1, myCmd, stTran, conn)
                DB.BaseSql.DAT.BasePayMDL.DeleteAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), intTmpNewAcmNo1, intNewPayNo, myCmd, stTran, conn) '刪除資料時也要刪除自動動支

                If chkBox.Checked = True Then
                    If intNewPayNo = 0 Then
                        intNewPayNo = DB.BaseSql.DAT.BasePayVal.GetNewPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, myCmd, stTran, conn)
                    End If

                    DB.BaseSql.DAT.BasePayMDL.SaveAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), objCtrl1.GetAcmNo1Val, BidFlag, IIf(BidFlag > 0, 1, 0), intNewPayNo, myCmd, stTran, conn)

                Else
                    intNewPayNo = 0
                End If

            End If

            '刪除核銷 與 購案分攤資料
            If Not objCtrl7 Is Nothing Then
                With objCtrl7
                    .intCtrlAcpPayNo = intNewPayNo
                    .intCtrlAcmNo1 = intTmpNewAcmNo1

                    .SaveData(, stTran)
                End With
            End If

            '重複執行SQL 敘述 
            stTran.Commit()
            ' Pass processing after the commit depends on the mode: 2 accounting, 3 secretary, 5
            ' unit.
            If strModFlag = "2" Then
                Call AccPassProcess()
            ElseIf strModFlag = "3" Then

                Call SecPassProcess()

            ElseIf strModFlag = "5" Then

                Call DepPassProcess()
            End If
            Call UpdateAcmReadyFlag()

            strRetVal = "Y"

        Catch compException As Exception
            ' On failure, objCtrl4's SaveList1Data runs before the message is shown.
            objCtrl4.SaveList1Data()
            ' set its response accordingly.
            ToolsFun.WebMsgFun.Show(compException.Message)

            strRetVal = "N"
        Finally

            myCmd.Dispose()
            ' 一定要接來將資料連線建立關閉掉。
            conn.Close()
            conn.Dispose()
        End Try

        Return strRetVal

    End Function

    ''' <summary>
    ''' Same sequence as UpdateEditData for a new entry, but nothing is deleted first. Auto-bid rows
    ''' are saved only when ticked, and a ticked auto temporary pay always takes a new pay number.
    ''' Returns "Y" or "N".
    ''' </summary>
    Private Function UpdateAddData()
        '重複執行首先要清空

        Dim conn As SqlConnection = MsDbFun.NewConn()
        conn.Open()
        Dim myCmd As SqlCommand = conn.CreateCommand
        myCmd.CommandType = CommandType.Text
        Dim stTran As SqlTransaction = conn.BeginTransaction '在開始的時候，就要先建立個trasenction
        myCmd.Connection = conn
        myCmd.Transaction = stTran

        Dim intNewPayNo As Integer      '儲存新建生成的再簽動支數字

        Try
            If Not objCtrl1 Is Nothing Then
                objCtrl1.SaveData(, stTran)
            End If

            If Not objCtrl2 Is Nothing Then
                objCtrl2.SaveData(, stTran)
            End If

            If Not objCtrl3 Is Nothing Then
                objCtrl3.SaveData(, stTran)
            End If

            If Not objCtrl4 Is Nothing Then
                objCtrl4.SaveData(, stTran)
            End If
            DB.BaseSql.DAT.BasicActFun.ChkWorkDepMoney(intDefYear, TBAcmWordNum.Text, objCtrl1.GetAcmWorkUnitNo, conn, myCmd, stTran)
            '產生新的再簽動支資料，並傳回動支項目
            Dim chkBox As CheckBox
            Dim BidFlag As Integer = 0

            chkBox = CType(Me.FindControl("CBAutoBid"), CheckBox)
            If Not chkBox Is Nothing Then
                If chkBox.Checked = True Then
                    DB.BaseSql.DAT.BaseBidMDL.SaveAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), objCtrl1.GetAcmNo1Val, myCmd, stTran, conn)
                    BidFlag = 1
                End If
            End If

            '設定一個動支項目，以便於之後能有一個目標得以刪除掉核銷動支資料
            Dim intTmpNewAcmNo1 As Integer = objCtrl1.GetAcmNo1Val

            chkBox = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
            intNewPayNo = 0
            If Not chkBox Is Nothing Then  '未來如果有愈來愈多資料，似乎將資料置入資料庫中，而動態關閉與開啟UC，是更好的選擇
                If chkBox.Checked = True Then
                    ' The new pay number is passed to SaveAutoTempPay and then to objCtrl7; with
                    ' the box unticked, objCtrl7 gets 0.
                    intNewPayNo = DB.BaseSql.DAT.BasePayVal.GetNewPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, myCmd, stTran, conn)

                    '自動請購

                    DB.BaseSql.DAT.BasePayMDL.SaveAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), intTmpNewAcmNo1, BidFlag, IIf(BidFlag > 0, 1, 0), intNewPayNo, myCmd, stTran, conn)  '  chkBox.Checked如果勾選，BidFlag不可為0，其他暫用0
                End If
            End If
            '刪除核銷 與 購案分攤資料
            If Not objCtrl7 Is Nothing Then
                With objCtrl7
                    .intCtrlAcpPayNo = intNewPayNo
                    .intCtrlAcmNo1 = intTmpNewAcmNo1
                    .SaveData(, stTran)
                End With
            End If


            stTran.Commit()

            If strModFlag = "2" Then
                Call AccPassProcess()
            ElseIf strModFlag = "3" Then

                Call SecPassProcess()

            ElseIf strModFlag = "5" Then
                Call DepPassProcess()
            End If

            Call UpdateAcmReadyFlag()

            Return "Y"

        Catch compException As Exception
            objCtrl4.SaveList1Data()
            ' set its response accordingly.
            ToolsFun.WebMsgFun.Show(compException.Message)

            Return "N"
        Finally

            myCmd.Dispose()
            ' 一定要接來將資料連線建立關閉掉。
            conn.Close()
            conn.Dispose()
        End Try
    End Function

#End Region

#Region "Search & Dropdwonlist"

    ''' <summary>
    ''' Searches for a word number typed as W or W-n. ChkSearchAcmWordNumM1 checks it against the
    ''' mode, unit, kind and list settings. On "OK", the department, month and pass filter it
    ''' reports are set on the dropdowns and the grid is moved to the record; any other result is
    ''' shown as a message.
    ''' </summary>
    Protected Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged

        If TBSearchSql.Text <> "" Then
            Dim strgroup, strPassKind, indexMsg As String
            Dim intMonth As Integer = 0
            indexMsg = DB.ActComFun.DAT.CoreFun.ChkSearchAcmWordNumM1(intDefYear, Trim(TBSearchSql.Text), strModFlag, strDefDepNo, strDefKidNum, strDefBgtKind, strDefBaseKidNum, strLoadSortDepFlag, strShowNotUnitPass, strgroup, intMonth, strPassKind)
            If indexMsg = "OK" Then

                Dim strAcmWorkUnitNo As String

                ' When a hyphen follows the first character, the text carries an acmNo1. The
                ' department becomes that entry's work unit when one is found, and the number
                ' after the hyphen is queued in intFindAcmNo1; W-3 queues 3.
                If TBSearchSql.Text.IndexOf("-") > 0 Then
                    strAcmWorkUnitNo = DB.ActComFun.DAT.CoreFun.GetM1AcmWorkUnitNoData(intDefYear, Trim(TBSearchSql.Text))
                    If strAcmWorkUnitNo & "" <> "" Then
                        strgroup = strAcmWorkUnitNo
                    End If

                    intFindAcmNo1 = Val(Trim(TBSearchSql.Text).Split("-")(1) & "")

                End If

                ' The search-dialog filter is cleared, so MoveToCurrentData searches without it.
                TBFindSql.Value = ""

                DDLSortDep.SelectedIndex = WebDDListFun.FindIdx(DDLSortDep.Items, strgroup & "")
                DDLSortMonth.SelectedIndex = WebDDListFun.FindIdx(DDLSortMonth.Items, intMonth)
                DDLSortPassFlag.SelectedIndex = WebDDListFun.FindIdx(DDLSortPassFlag.Items, strPassKind)

                '由Grid尋找到div
                MoveToCurrentData(, Trim(TBSearchSql.Text), TBFindSql.Value)

            Else
                ToolsFun.WebMsgFun.Show(indexMsg)

            End If

        End If
        ' The box is reset to its prompt text in every case, found or not.
        TBSearchSql.Text = "尋找動支編號"

    End Sub

    ''' <summary>
    ''' Each filter change returns to page 0 and queues a rebind. BindGrid1Data reads the department
    ''' from the dropdown itself.
    ''' </summary>
    Protected Sub DDLSortDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortDep.SelectedIndexChanged

        ClearGrid1Index()
        BindGrid1Data(, Nothing, Nothing, DDLSortMonth.SelectedValue, DDLSortDep.SelectedValue)

    End Sub

    Protected Sub DDLSortMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortMonth.SelectedIndexChanged

        ClearGrid1Index()
        BindGrid1Data(, Nothing, Nothing, DDLSortMonth.SelectedValue, DDLSortDep.SelectedValue)
    End Sub

    Protected Sub DDLSortPassFlag_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortPassFlag.SelectedIndexChanged

        ClearGrid1Index()
        BindGrid1Data(, Nothing, Nothing, DDLSortMonth.SelectedValue, DDLSortDep.SelectedValue)
    End Sub

#End Region


    ''' <summary>
    ''' Runs the accounting pass only in browse mode, only when the box is enabled, and only when
    ''' the postback was raised by this box. CheckedChanged also fires when a posted value differs
    ''' from view state, so postEventSourceID (the __EVENTTARGET form field) is compared with the
    ''' box's UniqueID.
    ''' </summary>
    Protected Sub CBAccPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAccPassFlag.CheckedChanged

        If Me.ViewState("strWorkStatus") <> "add" And Me.ViewState("strWorkStatus") <> "edit" Then
            If CBAccPassFlag.Enabled = True AndAlso (Request.Form(postEventSourceID) = CBAccPassFlag.UniqueID) Then
                '在會計室審核時如果勾選取消時，會在Function內檢查是否有核銷/購物/分攤的資料，如果有則不可將勾改掉，只可從
                '取消權限的模組去將其取消審核，才能將真正的移除資料，原來的設計時，讓人員回復為剛進入頁面的樣子，才不會造成
                '資料有人讀取後被刪掉的情況

                Dim strChkState As String = DB.ActComFun.DAT.ActDataStatus.ChkPayDataPassStatus(intDefYear, TBAcmWordNum.ToolTip, TBAcmWordNum.Text, objCtrl1.GetAcmNo1Val)
                ' A non-zero status from ChkPayDataPassStatus refuses the change with a message;
                ' the box is not switched back here.
                If Val(strChkState & "") = 0 Then
                    Call AccPassProcess()
                    Call UpdateAcmReadyFlag()
                Else
                    ToolsFun.WebMsgFun.Show("本筆資料已有核銷資料被會計室審核，無法取消審核。")

                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the accounting pass for the current acmNo1 and cascades it. Ticking also ticks the
    ''' unit and secretary passes, which are written under the login name plus "-(代)" only when
    ''' their tooltips record no approver. Unticking clears only cascaded ticks whose tooltip
    ''' carries "-(代)". All writes share one transaction, rolled back on error.
    ''' </summary>
    Private Sub AccPassProcess()

        Dim strChkFunc As String

        ' ChkStageData must return "OK" for this acmNo with these fixed arguments; otherwise its
        ' message is shown and nothing is written.
        strChkFunc = DB.BaseSql.DAT.BaseFun.ChkStageData(intDefYear, TBAcmWordNum.ToolTip, 2, -1, -1, 0, 0, -1)

        If strChkFunc <> "OK" Then
            ToolsFun.WebMsgFun.Show(strChkFunc)
            Exit Sub
        End If

        Dim conn As SqlConnection = MsDbFun.NewConn()
        conn.Open()

        Dim myCmd As SqlCommand = conn.CreateCommand
        myCmd.CommandType = CommandType.Text
        Dim stTran As SqlTransaction = conn.BeginTransaction '在開始的時候，就要先建立個trasenction
        myCmd.Connection = conn
        myCmd.Transaction = stTran
        Try

            Dim strPassDate As String

            Dim strDepMemo As String = ""
            Dim strSecMemo As String = ""
            Dim strAutoPassUserName As String = strLoginUserName

            Dim strWorkUserName As String = ""  '會計室不可能執行代理
            Dim strWorkDateTime As String = ""  '"2009/03/02 17:44:23"
            Dim strWorkMemo As String = ""

            If CBAccPassFlag.Checked = True Then
                ' The pass date is the parsed TBAcmPassDate when one is given and valid, otherwise
                ' today's date.
                If Trim(TBAcmPassDate.Text) <> "" Then
                    strPassDate = (ToolsFun.WebDateFun.StrToDate(TBAcmPassDate.Text) & "")
                End If

                If strPassDate = "" Then
                    strPassDate = Date.Today().Date
                End If

                CBAcmUnitPassFlag.Checked = True
                CBSecrearyFlag.Checked = True

            Else

                strPassDate = ""

                strWorkUserName = ""
                strWorkDateTime = ""
                strWorkMemo = ""

                Dim objTmpCheckBox As CheckBox

                objTmpCheckBox = CType(Me.FindControl("CBSecrearyFlag"), CheckBox)
                ' If the secretary box is visible, a proxy secretary tick is cleared, and the unit
                ' tick is cleared with it only if that is also a proxy. If the box is hidden, only
                ' a proxy unit tick is cleared. Ticks set by a named approver stay; e.g. secretary
                ' "X-(代)｜T" with unit "Y｜T" clears only the secretary tick.
                If Not objTmpCheckBox Is Nothing AndAlso objTmpCheckBox.Visible = True Then
                    If CBSecrearyFlag.ToolTip.IndexOf("-(代)") > 0 Then
                        CBSecrearyFlag.ToolTip = ""
                        CBSecrearyFlag.Checked = False

                        If CBAcmUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then

                            CBAcmUnitPassFlag.ToolTip = ""
                            CBAcmUnitPassFlag.Checked = False
                        End If
                    End If


                Else
                    If CBAcmUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then
                        CBAcmUnitPassFlag.ToolTip = ""
                        CBAcmUnitPassFlag.Checked = False
                    End If

                End If

            End If

            Dim intAcmNo1 As Integer = 0
            Dim BidFlag As Integer = 0

            intAcmNo1 = objCtrl1.GetAcmNo1Val

            ' A tooltip that is empty once the bar is removed means no approver is on record, so
            ' the secretary flag is written from the checkbox as a proxy entry. A recorded
            ' approver is not overwritten by this routine.
            If CBSecrearyFlag.ToolTip.Replace("｜", "") = "" Then

                DB.BaseSql.DAT.BaseAct.UpdateSecrearyFlag(intDefYear, Val(TBAcmWordNum.ToolTip), intAcmNo1,
                                            IIf(CBSecrearyFlag.Checked = True, "1", "0"),
                                            strLoginUserName & "-(代)", Nothing, -1, Nothing, conn, myCmd, stTran, Nothing)  '會記動支指從 objCtrl1.GetOnlyAcmNo1TxtVal
            End If

            If CBAcmUnitPassFlag.ToolTip.Replace("｜", "") = "" Then
                DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain1", intDefYear, Val(TBAcmWordNum.ToolTip),
                                                        IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"),
                                                            strPassDate, strLoginUserName & "-(代)", 0, intAcmNo1, -1, Nothing, conn, myCmd, stTran, Nothing)
            End If

            ' The accounting flag itself is always written, under the real login name.
            DB.BaseSql.DAT.BaseAct.UpdateAccPassFlag("actMain1", intDefYear, Val(TBAcmWordNum.ToolTip),
                                          IIf(CBAccPassFlag.Checked = True, "1", "0"),
                                              strPassDate, strLoginUserName, -1, intAcmNo1, -1, Nothing, conn, myCmd, stTran, Nothing)

            Dim chkBox As CheckBox

            chkBox = CType(Me.FindControl("CBEPayment"), CheckBox)
            If Not chkBox Is Nothing Then chkBox.Enabled = False

            chkBox = CType(Me.FindControl("CBAutoBid"), CheckBox)
            If Not chkBox Is Nothing Then
                If chkBox.Checked = True Then

                    ' Auto-bid entries get the same accounting flag in actMain2.
                    DB.BaseSql.DAT.BaseAct.UpdateAccPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip),
                                               IIf(CBAccPassFlag.Checked = True, "1", "0"),
                                                   strPassDate, strLoginUserName, -1, intAcmNo1, -1, Nothing, conn, myCmd, stTran, Nothing)

                    BidFlag = 1
                End If
            End If

            chkBox = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
            If Not chkBox Is Nothing Then
                If chkBox.Checked = True Then
                    Dim intNewPayNo As Integer
                    ' For auto temporary pay, the existing pay number for this acmNo1 is looked up
                    ' and its actPay row gets the same flag.
                    intNewPayNo = DB.BaseSql.DAT.BasePayVal.GetAutoTmpPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, intAcmNo1, myCmd, stTran, conn)
                    DB.BaseSql.DAT.BasePayMDL.UpdateAccPassFlag("actPay",
                                                                            intDefYear,
                                                                              Val(TBAcmWordNum.ToolTip),
                                                                            intDefYear,
                                                                              intNewPayNo,
                                                                            IIf(CBAccPassFlag.Checked = True, "1", "0"),
                                                                              strPassDate,
                                                                            -1, 0, Nothing, strLoginUserName, intAcmNo1, 0, conn, myCmd, stTran, Nothing)

                End If
            End If

            stTran.Commit()

        Catch compException As Exception
            ' set its response accordingly.
            stTran.Rollback()
            ToolsFun.WebMsgFun.Show(compException.Message)

        Finally

            stTran.Dispose()

            myCmd.Dispose()
            ' 一定要接來將資料連線建立關閉掉。
            conn.Close()
            conn.Dispose()

        End Try


    End Sub

#Region " Secrery Pass "
    ''' <summary>
    ''' Same guard as CBAccPassFlag_CheckedChanged. It applies the secretary decision and then
    ''' refreshes the ready flag.
    ''' </summary>
    Protected Sub CBSecrearyFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBSecrearyFlag.CheckedChanged

        If Me.ViewState("strWorkStatus") <> "add" And Me.ViewState("strWorkStatus") <> "edit" Then
            If CBSecrearyFlag.Enabled = True AndAlso (Request.Form(postEventSourceID) = CBSecrearyFlag.UniqueID) Then
                Call SecPassProcess()
                Call UpdateAcmReadyFlag()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the secretary pass for the current acmNo1 in one transaction. The date is objCtrl2's
    ''' quotation date when present and valid, else today. Ticking also ticks the unit pass;
    ''' unticking clears the unit tick only if it was a proxy. The unit flag and its auto-bid and
    ''' temporary-pay copies are written as a proxy only when no unit approver is recorded, while
    ''' the secretary flag is always written under the login name.
    ''' </summary>
    Private Sub SetSecPass()

        Dim conn As SqlConnection = MsDbFun.NewConn()
        conn.Open()
        Dim myComm As SqlCommand = conn.CreateCommand
        myComm.CommandType = CommandType.Text
        Dim stTran As SqlTransaction = conn.BeginTransaction '在開始的時候，就要先建立個trasenction
        myComm.Connection = conn
        myComm.Transaction = stTran

        Try
            Dim strSecrearyDate As String

            ' objCtrl2 exists only for the Prod kind. Otherwise the date stays Nothing, which
            ' compares equal to "" and becomes today.
            If objCtrl2 IsNot Nothing Then strSecrearyDate = objCtrl2.GetAcmQuotDate

            If strSecrearyDate = "" Then
                strSecrearyDate = Date.Today().Date
            Else
                strSecrearyDate = (ToolsFun.WebDateFun.StrToDate(strSecrearyDate) & "")  '(人員所登錄的日期)
                If strSecrearyDate = "" Then
                    strSecrearyDate = Date.Today().Date
                End If
            End If

            If CBSecrearyFlag.Checked = True Then
                CBAcmUnitPassFlag.Checked = True
            Else
                If CBAcmUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then
                    CBAcmUnitPassFlag.ToolTip = ""
                    CBAcmUnitPassFlag.Checked = False
                End If
            End If

            Dim intAcmNo1 As Integer = objCtrl1.GetAcmNo1Val
            Dim BidFlag As Integer = 0

            If CBAcmUnitPassFlag.ToolTip.Replace("｜", "") = "" Then
                '因為開關找出來可能有一樣但不同部室的，所只要回存董部室的就可以
                DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain1", intDefYear, Val(TBAcmWordNum.ToolTip),
                                                    IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"),
                                                        strSecrearyDate, strLoginUserName & "-(代)",
                                                         0, objCtrl1.GetAcmNo1Val, -1, Nothing, conn, myComm, stTran, Nothing)

                Dim chkBox As CheckBox
                chkBox = CType(Me.FindControl("CBEPayment"), CheckBox)
                If Not chkBox Is Nothing Then chkBox.Enabled = False

                chkBox = CType(Me.FindControl("CBAutoBid"), CheckBox)
                If Not chkBox Is Nothing Then
                    If chkBox.Checked = True Then
                        DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip),
                                                                IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"),
                                                                strSecrearyDate, strLoginUserName & "-(代)",
                                                         0, objCtrl1.GetAcmNo1Val, -1, Nothing, conn, myComm, stTran, Nothing)
                        BidFlag = 1

                    End If
                End If

                chkBox = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
                If Not chkBox Is Nothing Then
                    If chkBox.Checked = True Then

                        Dim intNewPayNo As Integer = DB.BaseSql.DAT.BasePayVal.GetAutoTmpPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, intAcmNo1, myComm, stTran, conn)  '傳入objCtrl1.intCtrlAcmNo1以外的數字 '傳回objCtrl1.intCtrlAcmNo1
                        DB.BaseSql.DAT.BasePayMDL.UpdateAcpUnitPassFlag("actPay",
                                                                                  intDefYear,
                                                                                  Val(TBAcmWordNum.ToolTip),
                                                                                IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"),
                                                                                strSecrearyDate, strLoginUserName & "-(代)",
                                                                              , intAcmNo1, BidFlag, intDefYear, intNewPayNo, , , conn, myComm, stTran)

                    End If
                End If
            End If

            DB.BaseSql.DAT.BaseAct.UpdateSecrearyFlag(intDefYear, Val(TBAcmWordNum.ToolTip),
                               intAcmNo1, IIf(CBSecrearyFlag.Checked = True, "1", "0"),
                                    strLoginUserName, Nothing, -1, Nothing, conn, myComm, stTran, Nothing)  '會記動支指從 objCtrl1.GetOnlyAcmNo1TxtVal

            '重複執行SQL 敘述 
            stTran.Commit()

        Catch compException As Exception
            ' set its response accordingly.
            stTran.Rollback()
            ToolsFun.WebMsgFun.Show(compException.Message)

        Finally

            stTran.Dispose()
            myComm.Dispose()

            ' 一定要接來將資料連線建立關閉掉。
            conn.Close()
            conn.Dispose()

        End Try

    End Sub

    '核定人員
    Private Sub SecPassProcess()

        ' Wrapper called by the save routines and the secretary checkbox handler.
        Call SetSecPass()

    End Sub
#End Region

#Region " Dep Pass "

    ''' <summary>
    ''' Same guard as the other pass boxes. It applies the unit pass and then refreshes the ready
    ''' flag.
    ''' </summary>
    Protected Sub CBAcmUnitPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAcmUnitPassFlag.CheckedChanged

        If Me.ViewState("strWorkStatus") <> "add" And Me.ViewState("strWorkStatus") <> "edit" Then
            If CBAcmUnitPassFlag.Enabled = True AndAlso (Request.Form(postEventSourceID) = CBAcmUnitPassFlag.UniqueID) Then

                Call DepPassProcess()
                Call UpdateAcmReadyFlag()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the unit pass for the current acmNo1 under the login name, dated today when ticked
    ''' and with an empty date when unticked. When those boxes are ticked, it also writes the same
    ''' flag on auto-bid actMain2 rows and on the auto temporary-pay actPay row. Unlike
    ''' AccPassProcess, it runs no stage check and touches no other pass flags.
    ''' </summary>
    Private Sub DepPassProcess()

        Dim conn As SqlConnection
        Dim myCmd As SqlCommand
        Dim stTran As SqlTransaction
        ' conn, myCmd and stTran are handed to CheckConnection, and the updates, Commit and
        ' cleanup below use them as they stand afterwards; bolNewConn keeps its Boolean result.
        Dim bolNewConn As Boolean = MyDBTools.DBSQLTool.CheckConnection(myCmd, stTran, conn)

        Try

            Dim intAcmNo1 As Integer = objCtrl1.GetAcmNo1Val

            Dim BidFlag As Integer = 0
            Dim strUnitPassDate As String = ""

            If CBAcmUnitPassFlag.Checked = True Then
                If strUnitPassDate = "" Then strUnitPassDate = Date.Today().Date
            Else

                strUnitPassDate = ""

            End If

            DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain1", intDefYear, Val(TBAcmWordNum.ToolTip),
                IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"),
                    strUnitPassDate, strLoginUserName, 0, intAcmNo1, -1, Nothing, conn, myCmd, stTran, Nothing)

            Dim chkBox As CheckBox

            chkBox = CType(Me.FindControl("CBEPayment"), CheckBox)
            If Not chkBox Is Nothing Then chkBox.Enabled = False

            chkBox = CType(Me.FindControl("CBAutoBid"), CheckBox)
            If Not chkBox Is Nothing Then
                If chkBox.Checked = True Then
                    DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip),
                                            IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"),
                                                strUnitPassDate, strLoginUserName, 0, intAcmNo1, -1, Nothing, conn, myCmd, stTran, Nothing)


                    BidFlag = 1
                End If
            End If

            chkBox = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
            If Not chkBox Is Nothing Then
                If chkBox.Checked = True Then
                    Dim intNewPayNo As Integer = DB.BaseSql.DAT.BasePayVal.GetAutoTmpPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, intAcmNo1, myCmd, stTran, conn)  '傳入objCtrl1.intCtrlAcmNo1以外的數字 '傳回objCtrl1.intCtrlAcmNo1
                    DB.BaseSql.DAT.BasePayMDL.UpdateAcpUnitPassFlag("actPay",
                                                                              intDefYear, Val(TBAcmWordNum.ToolTip),
                                                                            IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"),
                                                                                strUnitPassDate, strLoginUserName, ,
                                                                        intAcmNo1, BidFlag, intDefYear, intNewPayNo, , , conn, myCmd, stTran)

                End If
            End If

            stTran.Commit()

        Catch compException As Exception
            ' set its response accordingly.
            stTran.Rollback()
            ToolsFun.WebMsgFun.Show(compException.Message)

        Finally

            stTran.Dispose()
            myCmd.Dispose()

            ' 一定要接來將資料連線建立關閉掉。
            conn.Close()
            conn.Dispose()

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Recomputes the ready flag for the current acmNo and acmNo1 from actMain1Stage and actMain1,
    ''' then for the automatically saved rows. It runs after every save and every pass change,
    ''' outside their transactions.
    ''' </summary>
    Private Sub UpdateAcmReadyFlag()
        Dim intAcmNo1 As Integer = objCtrl1.GetAcmNo1Val
        Call DB.BaseSql.DAT.BaseAct.UpdateActReadyFlag("actMain1Stage", "actMain1", intDefYear, Trim(TBAcmWordNum.ToolTip), intAcmNo1)
        Call DB.BaseSql.DAT.BaseAct.UpdateAutoSaveDataReadyFlag(intDefYear, Trim(TBAcmWordNum.ToolTip), intAcmNo1) '將自動儲存的資料分開來處理
    End Sub

End Class
