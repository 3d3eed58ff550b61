' Page lifecycle for the bill case page. Page_Load copies the user's session defaults into
' page-level fields and reads the menu's mode string into option flags. Depending on the kind
' setting, it hides or loads optional controls, and on the first request it fills the department
' list and the grid. PreRender binds the grid and picks the shown row from the ViewState work
' status ("search", "add", "edit" or empty). PreRenderComplete pushes hand-over money and client
' scripts into the controls, then unhooks the user control events and drops every control
' reference. GetOtherUnitData takes a one-time hand-over value from session, named by the query
' string.
Imports System.Data.SqlClient
Imports DB.SystemData.DAT
Imports System.Web.UI.HtmlControls
Imports DB.BasicData.DAT
Imports DB.sysMenu.DAT
Imports DB.LSBAct.DAT
Imports DB.ActFun.DAT
Imports BL.ActFun.Biz.ActFun
Imports DB.AttItems.DAT
Imports ToolsFun

Partial Public Class FrmCaseOther
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The order matters here: session values and the menu mode must be in the fields before any
    ''' control is hidden or loaded, and before the grid or the department list is filled.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim MenuModeDR As System.Collections.SortedList

        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1)
        '=== 2006/5/29 add===
        intDefYear = CInt(Session("Default_Year")) '使用者登入之預設年度
        intDefMonth = CInt(Session("Default_Month")) '使用者登入之預設月份
        intDefYear = CInt(Session("Default_Year"))
        intDefMonth = CInt(Session("Default_Month"))
        strDefDepNo = Session("Default_UnitNo")
        strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo")
        strDefTeamNo = Session("default_TeamNo")
        strDefTeamName = Session("default_TeamName") '科組名稱
        strDefUserLevel = Session("default_Level") '使用者登入級別
        '=== 2006/5/29 add===
        '================================================================================================
        '2008.5.8 鎖帳日期是0911，
        '用session("LockDate")帶入時，因為"0911" 這樣的值會變成int
        '因此存入的值給空字串連接,這樣就會變成string了
        '================================================================================================
        strLockDate = Session("LockDate") & ""
        ' After this fallback strLockDate is never empty, so later code always gets a date string.
        If strLockDate = "" Then
            strLockDate = "1911/01/01"
        End If
        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")
        intUsrNo = StrFun.atoi(System.Web.HttpContext.Current.Session("default_UserSysNo"))
        intUsePowerNo = StrFun.atoi(sysMenuBZ.Request("usePowerNo", True))

        ' VB compares a Nothing string as equal to "", so a missing or an empty MenuID both take
        ' the no-permission branch below and end the response.
        strMenuID = Request.QueryString("MenuID") 'MenuID

        'strModFlag : 設定是共用功能 
        'strModFlag     作用    共用功能    非共用功能
        '   1           其他統計    1       2
        '   2           審查      2       1
        '   3           審定      3       1
        'strDefKidNum      1.領隊分攤：01.領隊 ，02.分攤(統)，03.原單位 
        '                 2.差旅費科目  01:"國內差旅", "02:國外差旅" ,03:短差"
        '                 3.加班費科目  01:平日 ,02:例假 ,03:國假
        'strAcmWordNum     代表差旅的代碼----01陸 02台 03港澳
        '                  代表加班費代碼----01平日 02例假 03國假

        If strMenuID <> Nothing Then
            ' The menu row comes back as a SortedList. An empty PK_MnuNo counts as no permission,
            ' and Response.End stops the request before any other field is set.
            MenuModeDR = SysDataDT.GetMenuModeDT(strMenuID)
            '先判斷是否有此MenuID權限，再執行底下動作
            If MenuModeDR("PK_MnuNo") & "" = "" Then
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                Dim arrMode() As String
                Dim intAmount As Integer
                Dim ll As Integer

                ' mnuMode is an &-separated list of key=value pairs. For example,
                ' "mod=2&AcmKidNum=Trl1&AllowAdd=0" gives strModFlag "2", strDefKidNum "Trl1" and
                ' strAllowAdd "0". Keys are matched case-insensitively except AcmKidNum, which
                ' must match exactly. Unknown keys are ignored, and a repeated key keeps its last
                ' value. A recognized key needs an "=", because its value is read from element 1.
                arrMode = Split(MenuModeDR("mnuMode") & "", "&")
                intAmount = UBound(arrMode)
                For ll = 0 To intAmount
                    If LCase(Split(arrMode(ll), "=")(0) & "") = "mod" Then
                        strModFlag = Split(arrMode(ll), "=")(1)
                    ElseIf Split(arrMode(ll), "=")(0) = "AcmKidNum" Then
                        strDefKidNum = Split(arrMode(ll), "=")(1)
                    ElseIf LCase(Split(arrMode(ll), "=")(0) & "") = LCase("ShowPassFlag") Then
                        strShowPassFlag = Split(arrMode(ll), "=")(1)
                    ElseIf LCase(Split(arrMode(ll), "=")(0) & "") = LCase("HisListFlag") Then
                        ' HisListFlag goes through CInt, so its value must be numeric or the load
                        ' fails.
                        intHisListFlag = CInt(Split(arrMode(ll), "=")(1))
                    ElseIf LCase(Split(arrMode(ll), "=")(0) & "") = LCase("AllowAdd") Then
                        strAllowAdd = Split(arrMode(ll), "=")(1)
                    ElseIf LCase(Split(arrMode(ll), "=")(0) & "") = LCase("ShowNotUnitPass") Then
                        strShowNotUnitPass = Split(arrMode(ll), "=")(1)
                    ElseIf LCase(Split(arrMode(ll), "=")(0) & "") = LCase("LoadSortDepFlag") Then
                        strLoadSortDepFlag = Split(arrMode(ll), "=")(1)
                    ElseIf LCase(Split(arrMode(ll), "=")(0) & "") = LCase("CateGrpFlag") Then
                        strCateGrpFlag = Split(arrMode(ll), "=")(1)
                    ElseIf LCase(Split(arrMode(ll), "=")(0) & "") = LCase("AutoPassByModify") Then
                        '開關(0:false, 1:true) 審訂是否自動帶入上一筆件的資料
                        strAutoPassByModify = IIf(Split(arrMode(ll), "=")(1) & "" = "", "0", Split(arrMode(ll), "=")(1))
                    ElseIf LCase(Split(arrMode(ll), "=")(0) & "") = LCase("EnableMarkDate") Then
                        ' EnableMarkDate, like AutoPassByModify and EnableWorkUserName, turns an
                        ' empty value into "0". DefPrePayFlag and ShowFundAccDetailNo keep an
                        ' empty string instead.
                        strEnableMarkDate = IIf(Split(arrMode(ll), "=")(1) & "" = "", "0", Split(arrMode(ll), "=")(1))
                    ElseIf LCase(Split(arrMode(ll), "=")(0) & "") = LCase("EnableWorkUserName") Then '是否顯示實際執行人員
                        strEnableWorkUserName = IIf(Split(arrMode(ll), "=")(1) & "" = "", "0", Split(arrMode(ll), "=")(1))
                    ElseIf LCase(Split(arrMode(ll), "=")(0) & "") = LCase("DefPrePayFlag") Then '設定是預暫付款流程
                        '目前共用是設定為1 使用預支流程
                        strDefAcvPrePayFlag = IIf(Split(arrMode(ll), "=")(1) & "" = "", "", Split(arrMode(ll), "=")(1)) '設定是預暫付款流程
                    ElseIf LCase(Split(arrMode(ll), "=")(0) & "") = LCase("ShowFundAccDetailNo") Then '資金會計科目明細
                        strShowFundAccDetailNo = IIf(Split(arrMode(ll), "=")(1) & "" = "", "", Split(arrMode(ll), "=")(1)) '資金會計科目明細
                    ElseIf LCase(Split(arrMode(ll), "=")(0) & "") = LCase("chkPower") Then '檢查是否有可配合度的單位權限
                        ' chkPower gets no default. An absent key leaves strchkPowerFlag as it
                        ' was.
                        strchkPowerFlag = Split(arrMode(ll), "=")(1)
                    End If
                Next
            End If
        Else
            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        ' 收件來源-------有值時 傳入帳單資訊是來自收件的
        strAcmWordNum = Request.QueryString("acmwordnum") & ""

        ' The test is a lower-cased Contains, so Trl1, Trl2 and STrl all match. Each of them sets
        ' strSentFlag to "0" and hides the four checkboxes. FindControl returns Nothing when a
        ' checkbox is not on the page, hence the null check before each one.
        If LCase(strDefKidNum).Contains(LCase("Trl")) Then
            strSentFlag = "0"

            '差旅費程式主單元要把此項隱藏起來
            Dim chkBox As System.Web.UI.WebControls.CheckBox
            chkBox = CType(FindControl("CBAllowanceFlag"), CheckBox)
            If Not chkBox Is Nothing Then
                chkBox.Visible = False
            End If

            chkBox = CType(FindControl("CBSeparateFlag"), CheckBox)
            If Not chkBox Is Nothing Then
                chkBox.Visible = False
            End If

            chkBox = CType(FindControl("CBEPayment"), CheckBox)
            If Not chkBox Is Nothing Then
                chkBox.Visible = False
            End If

            chkBox = CType(FindControl("CBDocFlag"), CheckBox)
            If Not chkBox Is Nothing Then
                chkBox.Visible = False
            End If

        End If


        ' Only the kind ProdEx (any case) loads the two product user controls into PlaceHolder3
        ' and PlaceHolder4, and the grid rows are shown for it.
        If LCase(strDefKidNum) = LCase("ProdEx") Then
            strShowFlagByAcmKidNum = "display:block"

            Dim PlaceHolder As System.Web.UI.WebControls.PlaceHolder
            PlaceHolder = CType(FindControl("PlaceHolder3"), PlaceHolder)
            If Not PlaceHolder Is Nothing Then
                Try 'Create an instance of the Web User Control.
                    objTmpCtrl3 = LoadControl("..\AppCtrls\CtrlsProd\UCActMainProd.ascx")

                Catch exp As Exception
                    objTmpCtrl3 = Nothing
                End Try
                ' If LoadControl throws, the reference is Nothing and CType keeps it Nothing. The
                ' control is then simply not added and no handlers are attached.
                objCtrl3 = CType(objTmpCtrl3, AppCtrls.UCActMainProd)
                If Not objCtrl3 Is Nothing Then
                    PlaceHolder.Controls.Add(objCtrl3)
                    ' These three handlers are removed again in PreRenderComplete, so they stay
                    ' attached for one request only.
                    AddHandler objCtrl3.GetAcmProdFac, AddressOf SetAllAcmProdFac
                    AddHandler objCtrl3.GetCBStatus, AddressOf SetCBStatus
                    AddHandler objCtrl3.SetQuotFlag, AddressOf SetQuotFlag
                End If
            End If

            PlaceHolder = CType(FindControl("PlaceHolder4"), PlaceHolder)
            If Not PlaceHolder Is Nothing Then
                Try 'Create an instance of the Web User Control.
                    objTmpCtrl4 = LoadControl("..\AppCtrls\CtrlsProd\UCProdApply.ascx")

                Catch exp As Exception
                    objTmpCtrl4 = Nothing
                End Try
                objCtrl4 = CType(objTmpCtrl4, AppCtrls.UCProdApply)
                If Not objCtrl4 Is Nothing Then
                    PlaceHolder.Controls.Add(objCtrl4)
                End If
            End If


        End If


        ' When no attachment item code is set yet, it is looked up by the menu alias, falling back
        ' to the menu name. MenuModeDR is always filled here, because a missing MenuID has already
        ' ended the response. An empty lookup result clears the objCtrl9 references.
        If strAtkCodeForTmpPay & "" = "" Then
            Dim strMenuName As String = ""
            strMenuName = MenuModeDR("mnuAlias") & ""
            If strMenuName = "" Then
                strMenuName = MenuModeDR("mnuName") & ""
            End If
            strAtkCodeForTmpPay = DB.AttItems.DAT.attGroupItem.GetAttItemForMenuVal(strMenuName & "")
            If strAtkCodeForTmpPay & "" = "" Then
                objCtrl9 = Nothing
                objTmpCtrl9 = Nothing
            End If
        End If

        '========================
        If IsPostBack = False Then
            Dim strPayName As String
            ' This runs first on the first request, so TBOtherUnitFlag is already filled when
            ' PreRender decides whether to start an Add.
            Call GetOtherUnitData()
            Select Case LCase(strDefKidNum)
                Case LCase("Extra")
                    strPayName = "值班費"
                Case LCase("Trl1")
                    strPayName = "國內差旅"
                Case LCase("Trl2")
                    strPayName = "國外差旅"
                Case LCase("STrl")
                    strPayName = "短差費"
            End Select

            ' The month number is used directly as the list index, so month 5 selects the item at
            ' index 5.
            DDLSortMonth.SelectedIndex = intDefMonth

            '-設定刪除確認
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")

            '-設定查詢彈跳視窗
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")
            '設定儲存按鈕
            BtnSave.Attributes.Add("onclick", "DisableAfterSubmit();" & Page.GetPostBackEventReference(BtnSave) & ";")
            '-部門名稱
            If strModFlag = "2" OrElse strModFlag = "3" Then '必須顯示可供申請的全單位(為了可傳送資料)
                ' Modes 2 and 3 list every department, with a leading placeholder item. All other
                ' modes list only the user's default department. In both cases FindIdx selects the
                ' default department.
                WebDDListFun.SetItems(DDLSortDep, DB.BasicData.DAT.BasicDataDT.GetDepDT, "......")
                DDLSortDep.SelectedIndex = WebDDListFun.FindIdx(DDLSortDep.Items, strDefDepNo)
            Else
                WebDDListFun.SetItems(DDLSortDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(, strDefDepNo))
                DDLSortDep.SelectedIndex = WebDDListFun.FindIdx(DDLSortDep.Items, strDefDepNo)
            End If

            ' The button state is set before the grid is loaded. PreRender then picks the row and
            ' loads its data.
            Call BtnSaveStatus()   '設定一開始的按鈕狀態
            Call BindGrid1Data()   '設定DataGrid1內的資料
        End If

        ' This runs on every request, postbacks included. On a first request with a hand-over,
        ' GetOtherUnitData has already called it once.
        Call SetOtherUnitData()

        Call SetAllCtrlVariable(, 1)
        ' The hidden field carries the mode flag to the client on every request.
        TBModFlag.Value = strModFlag
    End Sub


    Private Sub FrmCaseOther_PreLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreLoad

    End Sub

    ''' <summary>
    ''' PreRender binds the grid if a bind was flagged, opens Add for a first-request hand-over, and
    ''' then chooses which row to show based on the ViewState work status.
    ''' </summary>
    Private Sub FrmCaseOther_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        '======================= 控制項載入會影響Viewdata 所以複雜之控制項資料在控制項載入前需要寫好========================
        If BindFlag Then
            ' BindFlag is cleared after binding, so the grid is bound at most once here per
            ' request.
            DataGrid1.DataBind()
            BindFlag = False
        End If
        If IsPostBack = False Then
            If TBOtherUnitFlag.Value <> Nothing Then
                ' A first request that carries a hand-over value acts as if Add were clicked,
                ' passing Nothing as the sender and the arguments.
                BtnAdd_Click(Nothing, Nothing)
            End If
        End If

        If ViewState("strWorkStatus") = "search" Then   '確定查詢情況
            Call BindGrid1Data()   '重新設定DataGrid1內的資料
            ViewState("strWorkStatus") = ""
            DataGrid1.DataBind()   '重新設定DataGrid1內的資料
            '顯示目前查詢的項目
            If DataGrid1.Items.Count > 0 Then
                ' The selected index is checked before Items(SelectedIndex) is used. Column 0
                ' holds the "V" marker, and cells 2 and 4 give the keys passed to GetCurrentData.
                Call CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                Call GetCurrentData(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(4).Text)
            Else

            End If
        ElseIf (ViewState("strWorkStatus") <> "add") AndAlso (ViewState("strWorkStatus") <> "edit") Then '因為增加狀態帳單號碼還不存在所以不會找到資料
            If DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()
                ' For an Integer, <> Nothing means nonzero. A new bill number from a save moves
                ' the grid to that bill and is then cleared, so the next request falls back to the
                ' selected row.
                If intAddAcmNo <> Nothing Then
                    Call MoveToCurrentData(intAddAcmNo)
                    intAddAcmNo = Nothing
                Else
                    GetCurrentData(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(4).Text)
                End If
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            Else   '刪除後控制項重新設定
                ' An empty grid, such as after deleting the last row, clears the form instead of
                ' loading a row.
                Call TxtClear(False)
            End If
            ViewState("strWorkStatus") = ""
        Else
            ' While adding or editing, only the row marker is set, so the values typed into the
            ' form are kept.
            If DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            End If
        End If
        '-------- 2006/5/29 add ---------
        Call SetAllCtrlVariable(, 1)
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then  '因為增加狀態帳單號碼還不存在所以不會找到資料
            ' CheckBtnFun is skipped during add and edit, which leaves the button row as set by
            ' those actions.
            Call CheckBtnFun()     '檢查現在功能列所顯示的資料
        End If
    End Sub

    Private Sub FrmCaseOther_PreRenderComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRenderComplete
        If IsPostBack = False Then
            If TBOtherUnitFlag.Value <> Nothing Then
                ' On the first request, the hand-over amount dblUnitMoney is pushed into both main
                ' controls.
                objCtrl2.SetAcvMoney = dblUnitMoney
                objCtrl1.SetAcmMoney = dblUnitMoney
            End If
        End If

        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then  '因為增加狀態帳單號碼還不存在所以不會找到資料
            ' A non-empty top word number from objCtrl1 ticks CBAddVisa, if that checkbox is on
            ' the page.
            If objCtrl1.GetAcmTopWordNum <> "" Then
                Dim objCBAddVisa As CheckBox
                objCBAddVisa = CType(FindControl("CBAddVisa"), CheckBox)
                If Not objCBAddVisa Is Nothing Then
                    objCBAddVisa.Checked = True
                End If
            End If
        End If
        ' Only the value "0" disables Add. An absent or different AllowAdd leaves the button as it
        ' is.
        If strAllowAdd = "0" Then
            Me.BtnAdd.Enabled = False
        End If

        Dim intAcmNo As Integer
        intAcmNo = objCtrl1.GetAcmNo
        ' The pass frame address is built only for a saved bill, one whose bill number is greater
        ' than 0. Otherwise strPassFrameSrc keeps its earlier value.
        If intAcmNo > 0 Then
            strPassFrameSrc = "../UI.Comm.Web/FrmPassData.aspx?acmYear=" & intDefYear & "&acmno=" & intAcmNo & "&acmno1=0&acpPayYear=" & intDefYear & "&acppayno=1"
        End If
        '-------- 2006/5/29 add ---------

        If ViewState("strWorkStatus") = "add" OrElse ViewState("strWorkStatus") = "edit" Then
        Else
            ' ChkActDataInCash runs only outside add and edit.
            Call ChkActDataInCash()
        End If
        '===================== 設定 onclick 事件 =================
        Dim strPrintOnClick02 As String

        ' The print button and the pay-detail button share this query fragment, which starts with
        ' "&". For example, year 5, bill 12, word number "A" and kind Trl1 give
        ' "&acmYear=5&acmNo=12&acmwordnum=A&acmNo1=0&acpPayYear=5&acpPayNo=1&acmkidnum=Trl1&page1qty=7&page2qty=43".
        strPrintOnClick02 = "&acmYear=" & intDefYear & "&acmNo=" & objCtrl1.GetAcmNo & "&acmwordnum=" & objCtrl1.GetAcmWordNum & "&acmNo1=0&acpPayYear=" & intDefYear & "&acpPayNo=1&acmkidnum=" & strDefKidNum & "&page1qty=7&page2qty=43"

        BtnPrint1.Attributes.Add("onclick", "fnCallReportMenu('" & strPrintOnClick02 & "');")

        Dim btnPayDtlData As System.Web.UI.HtmlControls.HtmlInputButton
        ' BtnPayDtlData is an optional HTML button and gets its script only when it is present.
        btnPayDtlData = CType(FindControl("BtnPayDtlData"), HtmlInputButton)
        If Not btnPayDtlData Is Nothing Then
            btnPayDtlData.Attributes.Add("onclick", "fnCallPayDtlDialog('" & strPrintOnClick02 & "');")
        End If

        ' Handlers are removed at the end of each request. The objCtrl1 and objCtrl2 handlers are
        ' removed unconditionally, so both references must be set by now. Removing a delegate that
        ' was never added leaves the event unchanged.
        RemoveHandler objCtrl1.GetAllSessionData_Even, AddressOf GetAllSaveData
        RemoveHandler objCtrl1.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        RemoveHandler objCtrl1.SetVisaTypeVal, AddressOf SetVisaTypeVal
        RemoveHandler objCtrl1.SetPassData, AddressOf SetPassData
        RemoveHandler objCtrl2.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj
        RemoveHandler objCtrl2.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        RemoveHandler objCtrl2.ReLoadStaff, AddressOf ReLoadStaff
        RemoveHandler objCtrl2.GetAcmWordNum, AddressOf SetCtrlAcmWordNum
        If Not objCtrl3 Is Nothing Then
            RemoveHandler objCtrl3.GetAcmProdFac, AddressOf SetAllAcmProdFac
            RemoveHandler objCtrl3.GetCBStatus, AddressOf SetCBStatus
            RemoveHandler objCtrl3.SetQuotFlag, AddressOf SetQuotFlag
        End If

        ' Every user control reference is dropped once the pre-render work is done, and none of
        ' them is used after this point.
        objTmpCtrl1 = Nothing
        objTmpCtrl2 = Nothing
        If Not objTmpCtrl3 Is Nothing Then
            objTmpCtrl3 = Nothing
        End If
        If Not objTmpCtrl4 Is Nothing Then
            objTmpCtrl4 = Nothing
        End If
        If Not objTmpCtrl5 Is Nothing Then
            objTmpCtrl5 = Nothing
        End If
        If Not objTmpCtrl6 Is Nothing Then
            objTmpCtrl6 = Nothing
        End If

        If Not objTmpCtrl7 Is Nothing Then
            objTmpCtrl7 = Nothing
        End If
        If Not objTmpCtrl8 Is Nothing Then
            objTmpCtrl8 = Nothing
        End If
        If Not objTmpCtrl9 Is Nothing Then
            objTmpCtrl9 = Nothing
        End If

        objCtrl1 = Nothing
        objCtrl2 = Nothing
        If Not objCtrl3 Is Nothing Then
            objCtrl3 = Nothing
        End If
        If Not objCtrl4 Is Nothing Then
            objCtrl4 = Nothing
        End If
        If Not objCtrl5 Is Nothing Then
            objCtrl5 = Nothing
        End If
        If Not objCtrl6 Is Nothing Then
            objCtrl6 = Nothing
        End If

        If Not objCtrl7 Is Nothing Then
            objCtrl7 = Nothing
        End If
        If Not objCtrl8 Is Nothing Then
            objCtrl8 = Nothing
        End If
        If Not objCtrl9 Is Nothing Then
            objCtrl9 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' This is called only on the first request. A missing or empty sName, or an empty session
    ''' entry, leaves TBOtherUnitFlag empty, so no Add is started.
    ''' </summary>
    Private Sub GetOtherUnitData()
        Dim sName As String
        sName = Request.QueryString("sName")
        If sName <> Nothing Then
            ' sName names the session entry the caller filled. The entry is removed after one read,
            ' so a refresh finds it empty and the page opens without a hand-over.
            TBOtherUnitFlag.Value = Session(sName) & ""
            Session(sName) = Nothing
            ' SetOtherUnitData runs at once so the hand-over is applied before the first grid
            ' load.
            Call SetOtherUnitData()
        End If
    End Sub

End Class
