Imports System.Data.SqlClient
Imports System.Web.UI
Imports DB.LSBAct.DAT
Imports System.Web.UI.WebControls
Imports DB.BasicData.DAT
Imports ToolsFun
Imports DB.BaseSql.DAT
Imports DB.Base.BIZ
Imports DB.SystemData.DAT
Imports DB.AttItems.DAT
Imports DB.sysMenu.DAT
Imports DB.ActToOldAcc.BIZ
Imports DB.ActComFun.DAT
Imports System.Web

Partial Public Class FrmCysalinOther
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request. It reads the login state out of Session, checks that the menu entry
    ''' allows access and reads its mode flags. For the "ProdEx" kind it loads the product user
    ''' controls. On the first request only, it fills the lists and the grid.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The session check runs before any Session value is copied into the page fields below.
        BasicData.CheckSession(Me, Session("Default_UserName"), "1")

        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")

        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
        strDefDepNo = Session("Default_UnitNo")
        strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo")
        strDefTeamNo = Session("default_TeamNo")
        strDefTeamName = Session("default_TeamName")
        strDefUserLevel = Session("default_Level")
        strLockDate = Session("LockDate") & ""
        ' An empty or missing lock date becomes this fixed early date, so later comparisons always
        ' have a date string to work with.
        If strLockDate = "" Then strLockDate = "1911/01/01"
        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")

        intUsrNo = StrFun.atoi(HttpContext.Current.Session("default_UserSysNo"))
        intUsePowerNo = StrFun.atoi(sysMenuBZ.Request("usePowerNo", True))

        strMenuID = Request.QueryString("MenuID")
        Dim sortList As SortedList
        ' A missing MenuID, or a menu row without PK_MnuNo, shows the no-permission message and
        ' ends the response. Nothing after that runs for this request.
        If strMenuID <> Nothing Then
            sortList = SysDataDT.GetMenuModeDT(strMenuID, Nothing)
            If sortList("PK_MnuNo") & "" = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                Dim ModeAry() As String, intCount As Integer
                ' mnuMode holds "key=value" pairs joined by "&". For example,
                ' "mod=2&AcmKidNum=ProdEx&AllowAdd=0" sets strModFlag to "2", strDefKidNum to
                ' "ProdEx" and strAllowAdd to "0". Keys that are not listed are ignored. A listed
                ' key with no "=" after it makes the (1) index raise.
                ModeAry = Split(sortList("mnuMode") & "", "&")
                For intCount = 0 To UBound(ModeAry)
                    If LCase(Split(ModeAry(intCount), "=")(0)) = "mod" Then
                        strModFlag = Split(ModeAry(intCount), "=")(1)
                    ElseIf Split(ModeAry(intCount), "=")(0) = "AcmKidNum" Then
                        strDefKidNum = Split(ModeAry(intCount), "=")(1)
                    ElseIf LCase(Split(ModeAry(intCount), "=")(0)) = LCase("ShowPassFlag") Then
                        strShowPassFlag = Split(ModeAry(intCount), "=")(1)
                    ElseIf LCase(Split(ModeAry(intCount), "=")(0)) = LCase("HisListFlag") Then
                        intHisListFlag = Split(ModeAry(intCount), "=")(1)
                    ElseIf LCase(Split(ModeAry(intCount), "=")(0)) = LCase("AllowAdd") Then
                        strAllowAdd = Split(ModeAry(intCount), "=")(1)
                    ElseIf LCase(Split(ModeAry(intCount), "=")(0)) = LCase("ShowNotUnitPass") Then
                        strShowNotUnitPass = Split(ModeAry(intCount), "=")(1)
                    ElseIf LCase(Split(ModeAry(intCount), "=")(0)) = LCase("LoadSortDepFlag") Then
                        strLoadSortDepFlag = Split(ModeAry(intCount), "=")(1)
                    ElseIf LCase(Split(ModeAry(intCount), "=")(0)) = LCase("CateGrpFlag") Then
                        strCateGrpFlag = Split(ModeAry(intCount), "=")(1)
                    ElseIf LCase(Split(ModeAry(intCount), "=")(0)) = LCase("AutoPassByModify") Then
                        ' An empty value for these three flags is stored as "0", so later checks
                        ' never see an empty string.
                        strAutoPassByModify = IIf(Split(ModeAry(intCount), "=")(1) & "" = "", "0", Split(ModeAry(intCount), "=")(1))
                    ElseIf LCase(Split(ModeAry(intCount), "=")(0)) = LCase("EnableMarkDate") Then
                        strEnableMarkDate = IIf(Split(ModeAry(intCount), "=")(1) & "" = "", "0", Split(ModeAry(intCount), "=")(1))
                    ElseIf LCase(Split(ModeAry(intCount), "=")(0)) = LCase("EnableWorkUserName") Then
                        strEnableWorkUserName = IIf(Split(ModeAry(intCount), "=")(1) & "" = "", "0", Split(ModeAry(intCount), "=")(1))
                    ElseIf LCase(Split(ModeAry(intCount), "=")(0)) = LCase("DefPrePayFlag") Then
                        strDefAcvPrePayFlag = Split(ModeAry(intCount), "=")(1) & ""
                    ElseIf LCase(Split(ModeAry(intCount), "=")(0)) = LCase("ShowFundAccDetailNo") Then
                        strShowFundAccDetailNo = Split(ModeAry(intCount), "=")(1) & ""
                    ElseIf LCase(Split(ModeAry(intCount), "=")(0)) = LCase("chkPower") Then
                        strchkPowerFlag = Split(ModeAry(intCount), "=")(1)

                    End If
                Next
            End If
        Else
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If
        strAcmWordNum = (Request.QueryString("acmwordnum")) & ""

        ' Only the "ProdEx" kind gets the product controls. They are loaded on every request
        ' because dynamically added controls must be rebuilt before their events and state can be
        ' used.
        If LCase(strDefKidNum) = LCase("ProdEx") Then
            strShowFlagByAcmKidNum = "display:block"
            Dim myPlaceHolder As PlaceHolder = CType(Me.FindControl("PlaceHolder3"), PlaceHolder)
            If myPlaceHolder IsNot Nothing Then
                Try
                    ' A failed load is swallowed and leaves the reference Nothing. The CType below
                    ' then also yields Nothing, so no control is added and no handler is attached.
                    objTmpCtrl3 = Me.LoadControl("..\AppCtrls\CtrlsProd\UCActMainProd.ascx")
                Catch ex As System.Exception
                    objTmpCtrl3 = Nothing '載入動態控制項
                End Try
                objCtrl3 = CType(objTmpCtrl3, AppCtrls.UCActMainProd)
                If objCtrl3 IsNot Nothing Then
                    myPlaceHolder.Controls.Add(objCtrl3)
                    ' These handlers are detached again in PreRenderComplete, so they are attached
                    ' fresh on each request.
                    AddHandler objCtrl3.GetAcmProdFac, AddressOf SetAllAcmProdFac '該事件的觸法
                    AddHandler objCtrl3.GetCBStatus, AddressOf SetCBStatus
                    AddHandler objCtrl3.SetQuotFlag, AddressOf SetQuotFlag
                End If
            End If
            myPlaceHolder = CType(Me.FindControl("PlaceHolder4"), PlaceHolder)
            If myPlaceHolder IsNot Nothing Then
                Try
                    objTmpCtrl4 = Me.LoadControl("..\AppCtrls\CtrlsProd\UCProdApply.ascx")
                Catch ex As System.Exception
                    objTmpCtrl4 = Nothing '載入動態控制項
                End Try
                objCtrl4 = CType(objTmpCtrl4, AppCtrls.UCProdApply)
                If objCtrl4 IsNot Nothing Then
                    myPlaceHolder.Controls.Add(objCtrl4)
                End If
            End If
        End If

        ' The code is looked up by the menu's alias, or by its name when the alias is empty. If no
        ' code is found, the ninth control references are cleared.
        If (strAtkCodeForTmpPay & "") = "" Then
            Dim strAtkName = ""
            strAtkName = sortList("mnuAlias") & ""
            If strAtkName = "" Then
                strAtkName = sortList("mnuName") & ""
            End If
            strAtkCodeForTmpPay = attGroupItem.GetAttItemForMenuVal(strAtkName & "")
            If (strAtkCodeForTmpPay & "") = "" Then
                objCtrl9 = Nothing
                objTmpCtrl9 = Nothing
            End If
        End If


        ' List filling, button scripts and the first grid bind happen only on the first request;
        ' postbacks rely on view state.
        If Not IsPostBack Then
            ' Pulls any handed-over unit data into TBOtherUnitFlag before PreRender decides
            ' whether to start adding.
            GetOtherUnitData()
            Dim strKey As String

            Select Case LCase(strDefKidNum)

                Case LCase("Extra")
                    strKey = "值班費"
                Case LCase("Travel")
                    strKey = "差旅費"

                Case LCase("STrl")
                    strKey = "短差費"
            End Select

            ' The default month number is used directly as the list index.
            DDLSortMonth.SelectedIndex = intDefMonth

            ' The delete postback happens only if both confirmations are accepted; cancelling
            ' either returns false.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) " & _
                        "return confirm('確定要永久刪除本筆資料?'); else return false;")
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")

            ' The explicit postback reference keeps the save working after DisableAfterSubmit
            ' disables the button, since a disabled button does not post itself.
            BtnSave.Attributes.Add("onclick", "DisableAfterSubmit();" & GetPostBackEventReference(BtnSave) & ";")
            ' Mode "2" lists every department under a "......" entry. Any other mode lists only
            ' the default department. In both cases the default department is preselected.
            If strModFlag = "2" Then

                WebDDListFun.SetItems(DDLSortDep, BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
                DDLSortDep.SelectedIndex = WebDDListFun.FindIdx(DDLSortDep.Items, strDefDepNo, False)
            Else
                WebDDListFun.SetItems(DDLSortDep, BasicDataDT.GetDepDT(Nothing, strDefDepNo, Nothing, Nothing, 0, False, Nothing, Nothing), Nothing, Nothing, False, True)
                DDLSortDep.SelectedIndex = WebDDListFun.FindIdx(DDLSortDep.Items, strDefDepNo, False)
            End If

            BtnSaveStatus()
            BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)

        End If

        ' The hidden field is parsed again on every request, so postbacks keep intUnitYear,
        ' strUnitKey and dblUnitMoney.
        SetOtherUnitData()

        If ViewState("strWorkStatus") = "add" OrElse ViewState("strWorkStatus") = "edit" Then

        End If

        SetAllCtrlVariable(Nothing, 1) '用於設置對應可切換的顯變量
        TBModFlag.Value = strModFlag '用於接收端選擇顯示的添加將用於在主檔編輯時調用的模式選擇 2006-09-11

    End Sub

    Private Sub FrmCysalinOther_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        ' A bind requested during event handling is done once here, then the flag is reset.
        If BindFlag = True Then
            DataGrid1.DataBind()
            BindFlag = False
        End If
        '顯示資料

        If Not IsPostBack Then
            ' On a first request that carried handed-over unit data, add mode starts
            ' automatically.
            If TBOtherUnitFlag.Value <> Nothing Then
                BtnAdd_Click(Nothing, Nothing)
            End If
        End If

        ' After a search, the grid is rebound and the status cleared. The selected row is marked
        ' with "V", and the record keyed by cells 2 and 4 is loaded.
        If ViewState("strWorkStatus") = "search" Then
            BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
            ViewState("strWorkStatus") = ""
            DataGrid1.DataBind()
            If DataGrid1.Items.Count > 0 Then
                ' CheckGrid1IndexValide is called before SelectedIndex is used to index Items.
                CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                GetCurrentData(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(4).Text, Nothing, Nothing)
            Else

            End If
        ElseIf ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            If DataGrid1.Items.Count > 0 Then
                CheckGrid1IndexValide()
                ' A nonzero intAddAcmNo moves to the record just added, and is then reset so later
                ' requests fall back to the selected row. An empty grid clears the fields instead.
                If intAddAcmNo <> 0 Then
                    MoveToCurrentData(intAddAcmNo, Nothing, Nothing, Nothing)
                    intAddAcmNo = 0
                Else
                    GetCurrentData(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(4).Text, Nothing, Nothing)
                End If
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            Else
                TxtClear(False)
            End If
            ViewState("strWorkStatus") = ""
        Else
            If DataGrid1.Items.Count > 0 Then
                CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            End If
        End If

        SetAllCtrlVariable(Nothing, 1) '用於設置對應可切換的顯變量
        ' Button states are recalculated only outside add or edit, so the edit-time button states
        ' are left as they are.
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            CheckBtnFun()
        End If
    End Sub


    ''' <summary>
    ''' 頁面最後加載的時候
    ''' </summary>
    Private Sub FrmCysalinOther_PreRenderComplete(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRenderComplete
        Dim tmpBtn As HtmlControls.HtmlInputButton


        If Not IsPostBack Then
            If TBOtherUnitFlag.Value <> Nothing Then

                ' dblUnitMoney comes from SetOtherUnitData. Val turns a non-numeric amount into 0.
                objCtrl2.SetAcvMoney = dblUnitMoney
                objCtrl1.SetAcmMoney = dblUnitMoney

            End If
        End If
        '驗證是否第一次添加主檔資料時?
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            ' Outside add or edit, a non-empty top word number ticks the add-visa box.
            Dim strAcmWrodNum As String = objCtrl1.GetAcmTopWordNum()
            Dim myCheckBox As WebControls.CheckBox
            If strAcmWrodNum <> "" Then '如果存在該值
                myCheckBox = CType(FindControl("CBAddVisa"), WebControls.CheckBox)
                ' A layout without the box has nothing to tick.
                If myCheckBox IsNot Nothing Then
                    myCheckBox.Checked = True
                End If
            End If
        End If
        ' Only the exact value "0" disables adding; an empty or missing flag leaves the button as
        ' it is.
        If strAllowAdd = "0" Then
            BtnAdd.Enabled = False
        End If

        Dim intKey As Integer
        intKey = objCtrl1.GetAcmNo
        ' The pass frame address is built only for a saved record. With key 15, it ends in
        ' "acmno=15&acmno1=0&acpPayYear=" followed by the default year "&acppayno=1".
        If intKey > 0 Then
            strPassFrameSrc = "../UI.Comm.Web/FrmPassData.aspx?acmYear=" & intDefYear & "&acmno=" & intKey & "&acmno1=" & 0 & _
                "&acpPayYear=" & intDefYear & "&acppayno=" & 1
        End If

        If ViewState("strWorkStatus") = "add" OrElse ViewState("strWorkStatus") = "edit" Then

        Else
            ' The cash check runs only when no add or edit is in progress.
            ChkActDataInCash()
        End If

        Dim strTmp As String
        ' This fragment starts with "&", so the client script can append it to its own address.
        ' The same fragment feeds both the print and the pay-detail buttons, with fixed page sizes
        ' of 7 and 43.
        strTmp = "&acmYear=" & intDefYear & "&acmNo=" & objCtrl1.GetAcmNo & _
"&acmwordnum=" & objCtrl1.GetAcmWordNum & "&acmNo1=" & "0" & _
"&acpPayYear=" & intDefYear & "&acpPayNo=" & 1 & "&acmkidnum=" & strDefKidNum & _
"&page1qty=" & 7 & "&page2qty=" & 43
        BtnPrint1.Attributes.Add("onclick", "fnCallReportMenu('" & strTmp & "');")
        tmpBtn = CType(FindControl("BtnPayDtlData"), HtmlControls.HtmlInputButton)
        ' The pay-detail button exists only in some layouts, so it gets its script only when it is
        ' found.
        If tmpBtn IsNot Nothing Then
            tmpBtn.Attributes.Add("onclick", "fnCallPayDtlDialog('" & strTmp & "');")
        End If
        '移除事件綁定
        RemoveHandler objCtrl1.GetAllSessionData_Even, AddressOf GetAllSaveData
        ' These handlers are detached before the control references are dropped below. The
        ' objCtrl3 handlers are removed only when Page_Load actually loaded that control.
        RemoveHandler objCtrl1.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        RemoveHandler objCtrl1.SetVisaTypeVal, AddressOf SetVisaTypeVal '設置卡別內容
        RemoveHandler objCtrl1.SetPassData, AddressOf SetPassData
        RemoveHandler objCtrl2.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj
        RemoveHandler objCtrl2.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        RemoveHandler objCtrl2.ReLoadStaff, AddressOf ReLoadStaff
        RemoveHandler objCtrl2.GetAcmWordNum, AddressOf SetCtrlAcmWordNum
        If objCtrl3 IsNot Nothing Then
            RemoveHandler objCtrl3.GetAcmProdFac, AddressOf SetAllAcmProdFac
            RemoveHandler objCtrl3.GetCBStatus, AddressOf SetCBStatus
            RemoveHandler objCtrl3.SetQuotFlag, AddressOf SetQuotFlag
        End If


        ' The page drops its control references at the end of each request. objCtrl3 and objCtrl4
        ' are loaded again by Page_Load on the next request.
        objTmpCtrl1 = Nothing
        objTmpCtrl2 = Nothing

        If objTmpCtrl3 IsNot Nothing Then
            objTmpCtrl3 = Nothing
        End If

        If objTmpCtrl4 IsNot Nothing Then
            objTmpCtrl4 = Nothing
        End If

        If objTmpCtrl5 IsNot Nothing Then
            objTmpCtrl5 = Nothing
        End If

        If objTmpCtrl6 IsNot Nothing Then
            objTmpCtrl6 = Nothing
        End If

        If objTmpCtrl7 IsNot Nothing Then
            objTmpCtrl7 = Nothing
        End If

        If objTmpCtrl8 IsNot Nothing Then
            objTmpCtrl8 = Nothing
        End If

        If objTmpCtrl9 IsNot Nothing Then
            objTmpCtrl9 = Nothing
        End If

        objCtrl1 = Nothing
        objCtrl2 = Nothing
        If objCtrl3 IsNot Nothing Then
            objCtrl3 = Nothing
        End If

        If objCtrl4 IsNot Nothing Then
            objCtrl4 = Nothing
        End If

        If objCtrl5 IsNot Nothing Then
            objCtrl5 = Nothing
        End If

        If objCtrl6 IsNot Nothing Then
            objCtrl6 = Nothing
        End If
        If objCtrl7 IsNot Nothing Then
            objCtrl7 = Nothing
        End If
        If objCtrl8 IsNot Nothing Then
            objCtrl8 = Nothing
        End If
        If objCtrl9 IsNot Nothing Then
            objCtrl9 = Nothing
        End If

    End Sub


    Private Sub GetOtherUnitData()
        Dim strKey As String

        ' sName names a Session entry holding the handed-over unit data. Without it there is
        ' nothing to take over.
        strKey = Request.QueryString("sName")
        If strKey = Nothing Then
            Exit Sub
        End If

        ' An entry already taken (the address opened again) is missing, and then nothing is handed over.
        TBOtherUnitFlag.Value = Session(strKey) & "" '取得session 資料
        ' Removing the entry makes the hand-over one-time. The value lives on only in the hidden
        ' field.
        Session.Item(strKey) = Nothing

        ' The data is parsed at once, so the unit fields are set for the rest of this first
        ' request.
        SetOtherUnitData()
    End Sub

    ''' <summary>
    ''' 設置其他資料
    ''' </summary>
    Private Sub SetOtherUnitData()
        ' An empty hidden field leaves the unit fields unchanged.
        If TBOtherUnitFlag.Value <> "" Then
            Dim strAry() As String
            Dim intCount As Integer

            ' The value holds "unitYear=…&unitkey=…&unitmoney=…", and the keys match in any case.
            ' For example, "unitYear=5&unitkey=A1&unitmoney=1200.5" gives 5, "A1" and 1200.5.
            ' Other keys are ignored.
            strAry = TBOtherUnitFlag.Value.Split("&")

            For intCount = 0 To UBound(strAry)
                If LCase(Split(strAry(intCount), "=")(0)) = LCase("unitYear") Then
                    intUnitYear = Split(strAry(intCount), "=")(1)
                ElseIf LCase(Split(strAry(intCount), "=")(0)) = LCase("unitkey") Then
                    strUnitKey = Split(strAry(intCount), "=")(1)
                ElseIf LCase(Split(strAry(intCount), "=")(0)) = LCase("unitmoney") Then
                    dblUnitMoney = Val(Split(strAry(intCount), "=")(1) & "")
                End If
            Next
        End If
    End Sub


    Private Sub AutoSetBgtDepData(ByVal parWorkDepCode As String, ByVal parWorkDepName As String)
        ' The budget department name is the property index, and the code is the value stored under
        ' it.
        objCtrl2.SetBgtDep(parWorkDepName) = parWorkDepCode
    End Sub
    '設置傳票新增時，自動抓取支付日期到執行面傳票
    Private Sub SetPassData(ByVal parPassDate As String, ByVal parPassName As String, ByVal parPassMemo As String, ByVal parPassMoney As String)
        Dim myTextbox As WebControls.TextBox
        ' Both text boxes are looked up by ID and may be absent from the layout, so each one is
        ' filled only when found. The date is converted by WDateToCDate before display.
        myTextbox = CType(FindControl("TBAcmPassDate"), WebControls.TextBox)
        If myTextbox IsNot Nothing Then
            myTextbox.Text = BaseBiz.WDateToCDate(parPassDate & "")
        End If
        myTextbox = CType(FindControl("TBAcmPassMemo"), WebControls.TextBox)
        If myTextbox IsNot Nothing Then
            myTextbox.Text = parPassMemo & ""
        End If
    End Sub

End Class
