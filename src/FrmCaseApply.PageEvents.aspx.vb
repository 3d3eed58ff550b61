' Page-lifecycle handlers for the case application form, together with the callbacks that the
' child controls raise. Page_Load copies session defaults and login identity into page fields and
' checks access through the MenuID query string. It parses the menu's mode string into feature
' flags, loads optional user controls and, on the first request, fills the department list and
' binds the grid. PreRender uses ViewState("strWorkStatus") to choose which grid row becomes
' current. PreRenderComplete then sets button states, detaches the child-control handlers and
' clears their references. SetQuotFlag and SetCBStatus convert between the CBSecrearyFlag checkbox
' with its tooltip and the quote, name and time values that objCtrl3 exchanges.
Partial Public Class FrmCaseApply
    Inherits System.Web.UI.Page
#Region "程式設計說明"
    '說明：簽案系統
    '程式檔名：FrmCaseApply.aspx.vb

#End Region
#Region "Web 表單設計工具產生的程式碼"

#End Region

#Region "本單元的私用函數"


#End Region

#Region "內建函數"

    ''' <summary>
    ''' Field values set here are read by PreRender and PreRenderComplete later in the same request.
    ''' The menu mode must be parsed before the user controls are loaded and before strModFlag is
    ''' used.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objmenu As SortedList
        Dim arrObjs() As String
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), "1")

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

        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")


        ' An empty level falls back to "9". Appending "" to LockDate turns a missing session value
        ' into "", so the 1911/01/01 fallback covers both a missing and an empty value.
        strDefUserLevel = Session("default_Level")
        If strDefUserLevel = "" Then strDefUserLevel = "9" '預設權限等級為9  

        strLockDate = Session("LockDate") & ""
        If strLockDate = "" Then strLockDate = "1911/01/01"

        strMenuID = Request.QueryString("MenuID")
        ' In Visual Basic a String compared with Nothing equals "", so both a missing and an empty
        ' MenuID take the Else branch and are refused access.
        If strMenuID <> Nothing Then
            objmenu = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(strMenuID, Nothing)
            ' An empty key means no menu row was found. Response.End stops the request, so later
            ' code can rely on objmenu being loaded.
            If objmenu("PK_MnuNo") & "" = "" Then
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else

                ' mnuMode holds "key=value" pairs joined by "&". For example, "mod=2&AllowAdd=0"
                ' sets strModFlag to "2" and strAllowAdd to "0". Keys match without regard to
                ' case, unknown keys are ignored, and a repeated key keeps its last value.
                arrObjs = Split(objmenu("mnuMode") & "", "&")
                For i As Integer = 0 To UBound(arrObjs)
                    If LCase(Split(arrObjs(i), "=")(0)) = "mod" Then
                        strModFlag = Split(arrObjs(i), "=")(1)
                    ElseIf LCase(Split(arrObjs(i), "=")(0)) = LCase("AcmKidNum") Then
                        strDefKidNum = Split(arrObjs(i), "=")(1)
                    ElseIf LCase(Split(arrObjs(i), "=")(0)) = LCase("HisListFlag") Then
                        intHisListFlag = Split(arrObjs(i), "=")(1)
                    ElseIf LCase(Split(arrObjs(i), "=")(0)) = LCase("AllowAdd") Then
                        strAllowAdd = Split(arrObjs(i), "=")(1)
                    ElseIf LCase(Split(arrObjs(i), "=")(0)) = LCase("LoadSortDepFlag") Then
                        strLoadSortDepFlag = Split(arrObjs(i), "=")(1)
                    ElseIf LCase(Split(arrObjs(i), "=")(0)) = LCase("ShowNotUnitPass") Then
                        strShowNotUnitPass = Split(arrObjs(i), "=")(1)
                    ElseIf LCase(Split(arrObjs(i), "=")(0)) = LCase("ShowDDLOulYear") Then
                        strShowDDLOulYear = Split(arrObjs(i), "=")(1)
                    ElseIf LCase(Split(arrObjs(i), "=")(0)) = LCase("DefBgtKind") Then
                        strDefBgtKind = Split(arrObjs(i), "=")(1)
                    ElseIf LCase(Split(arrObjs(i), "=")(0)) = LCase("NextYearFlag") Then
                        strDefNextYearFlag = Split(arrObjs(i), "=")(1)
                    ElseIf LCase(Split(arrObjs(i), "=")(0)) = LCase("CateGrpFlag") Then
                        strCateGrpFlag = Split(arrObjs(i), "=")(1)
                    ElseIf LCase(Split(arrObjs(i), "=")(0)) = LCase("EnableWorkUserName") Then
                        ' An empty value becomes "0", so this flag is never left blank when its
                        ' key is present. The same rule applies to EnableMarkDate and
                        ' AutoPassByModify below.
                        strEnableWorkUserName = IIf((Split(arrObjs(i), "=")(1) & "") = "", "0", Split(arrObjs(i), "=")(1))
                    ElseIf LCase(Split(arrObjs(i), "=")(0)) = LCase("EnableMarkDate") Then
                        strEnableMarkDate = IIf((Split(arrObjs(i), "=")(1) & "") = "", "0", Split(arrObjs(i), "=")(1))
                    ElseIf LCase(Split(arrObjs(i), "=")(0)) = LCase("AtkCodeForTmpPay") Then
                        strAtkCodeForTmpPay = Split(arrObjs(i), "=")(1)
                    ElseIf LCase(Split(arrObjs(i), "=")(0)) = LCase("AutoPassByModify") Then
                        strAutoPassByModify = IIf((Split(arrObjs(i), "=")(1) & "") = "", "0", Split(arrObjs(i), "=")(1))
                    End If
                Next
            End If
        Else

            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        ' When mnuMode has no NextYearFlag, "0" is used.
        If strDefNextYearFlag = "" Then strDefNextYearFlag = "0"


        ' A missing acmwordnum parameter becomes "", so later string tests need no Nothing check.
        strAcmWordNum = Request.QueryString("acmwordnum")
        If strAcmWordNum Is Nothing Then strAcmWordNum = ""

        '動態載入其他外部使用者控制項
        If LCase(strDefKidNum) = LCase("Prod1") OrElse LCase(strDefKidNum) = LCase("Case") Then

            ' The two extra controls are loaded only when the kid number is "Prod1" or "Case", in
            ' any letter case.
            Dim phd As System.Web.UI.WebControls.PlaceHolder
            phd = CType(FindControl("PlaceHolder4"), System.Web.UI.WebControls.PlaceHolder)    'UCActMainDoc
            If phd IsNot Nothing Then
                ' If loading fails, both references are set to Nothing, and later code then treats
                ' the control as absent.
                Try
                    objTmpCtrl4 = LoadControl("..\AppCtrlOfficial\UCActMainDoc.ascx")
                    objCtrl4 = objTmpCtrl4
                    If objCtrl4 IsNot Nothing Then
                        phd.Controls.Add(objCtrl4)
                    End If
                Catch ex As Exception
                    objTmpCtrl4 = Nothing
                    objCtrl4 = Nothing
                End Try
            End If

            phd = CType(FindControl("PlaceHolder5"), System.Web.UI.WebControls.PlaceHolder)    'UCInformDep
            If phd IsNot Nothing Then
                Try
                    objTmpCtrl5 = LoadControl("..\AppCtrlInformDep\UCInformDep.ascx")
                    objCtrl5 = objTmpCtrl5
                    If objCtrl5 IsNot Nothing Then
                        phd.Controls.Add(objCtrl5)
                    End If
                Catch ex As Exception
                    objTmpCtrl5 = Nothing
                    objCtrl5 = Nothing
                End Try
            End If
        End If

        '表示 含復文資料。
        If strModFlag = "2" Then
            ' Mode "2" shows the pass table and the category group controls. Other modes hide only
            ' TablePass and leave the other two with their markup visibility.
            TablePass.Visible = True
            ltCateGrpText.Visible = True
            CBCateGrpFlag.Visible = True
        Else
            TablePass.Visible = False
        End If

        '判斷是否為第一次執行本畫面/非由其他頁面進入本單元，為true才執行此行
        If Page.IsPostBack = False Then

            ' Everything in this block runs only on the first request.
            GetOtherUnitData()      '抓取其他單位資料

            '設定月份的處理
            DDLSortMonth.SelectedIndex = intDefMonth

            ' The user must confirm twice. Returning false from either dialog cancels the
            ' postback.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")
            ' The button is disabled on the client before the explicit postback call, so the form
            ' is still submitted and cannot be sent a second time.
            BtnSave.Attributes.Add("onclick", "DisableAfterSubmit();" & GetPostBackEventReference(BtnSave) & ";")

            ' Modes "2" and "3" list every department under a "......" first item and preselect
            ' the user's default department. Other modes list only the default department.
            If strModFlag = "2" OrElse strModFlag = "3" Then
                If strModFlag = "2" Then strShowFlag = "display:block"

                Call ToolsFun.WebDDListFun.SetItems(DDLSortDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Date.Today, 0, False, Nothing, Nothing), "......", Nothing, False, True)
                DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortDep.Items, strDefDepNo, False)
            Else
                Call ToolsFun.WebDDListFun.SetItems(DDLSortDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, strDefDepNo, Nothing, Date.Today, 0, False, Nothing, Nothing), Nothing, Nothing, False, True)
            End If

            '儲存按鈕的狀態，為true才顯示儲存按鈕
            Call BtnSaveStatus()

            Call BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)            '繫結DataGrid1

        End If

        ' The attachment code is looked up by menu name, with mnuAlias taking precedence over
        ' mnuName. If nothing is found, the references to the control in PlaceHolder4 are dropped.
        If strAtkCode & "" = "" Then
            Dim strMenuName As String = ""
            strMenuName = objmenu("mnuAlias") & ""
            If strMenuName = "" Then strMenuName = objmenu("mnuName") & ""
            strAtkCode = DB.AttItems.DAT.attGroupItem.GetAttItemForMenuVal(strMenuName & "")
            If strAtkCode & "" = "" Then
                objCtrl4 = Nothing : objTmpCtrl4 = Nothing
            End If
        End If

        ' A value given by AtkCodeForTmpPay in mnuMode skips this lookup. Otherwise the same
        ' menu-name lookup decides whether the objCtrl7 references are kept.
        If strAtkCodeForTmpPay & "" = "" Then
            Dim strMenuName As String = ""
            strMenuName = objmenu("mnuAlias") & ""
            If strMenuName = "" Then strMenuName = objmenu("mnuName") & ""
            strAtkCodeForTmpPay = DB.AttItems.DAT.attGroupItem.GetAttItemForMenuVal(strMenuName & "")
            If strAtkCodeForTmpPay & "" = "" Then
                objCtrl7 = Nothing : objTmpCtrl7 = Nothing
            End If
        End If


        Call SetOtherUnitData() '設定其他單位資料

        Call SetAllCtrlVariable()

        ' This is recomputed on every request and overrides the first-request value set above.
        ' Mode "2" shows the block and every other mode hides it.
        If strModFlag = "2" Then
            strShowFlag = "display:block"
        Else
            strShowFlag = "display:none"
        End If
        '儲存狀態為了區別加會辦復文
        TBModFlag.Value = strModFlag

    End Sub

    ''' <summary>
    ''' The status left by the button handlers decides how the grid selection and the detail fields
    ''' are refreshed before rendering.
    ''' </summary>
    Private Sub FrmCaseApply_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        '如果 IsPostBack ，PreRender繫結datagrid
        If BindFlag = True Then
            ' The grid is bound at most once per flagged request, and the flag is then reset.
            DataGrid1.DataBind()
            BindFlag = False
        End If

        ' On the first request, a non-empty other-unit flag starts a new entry straight away and
        ' prefills the amount and memo with the other unit's values.
        If Page.IsPostBack = False Then
            If TBOtherUnitFlag.Value <> "" Then
                Call BtnAdd_Click(Nothing, Nothing)    '新增簽辦資料
                TBAcmMoney.Text = dblUnitMoney
                TBAcmMemo.Text = strUnitAcmMemo
            End If
        End If

        '顯示檢索Form的所有資料
        If ViewState("strWorkStatus") = "search" Then
            ' After a search the grid is rebound and the status is cleared. The selected row's
            ' cells 2 and 14 are used to load its detail, and cell 0 is marked "V". An empty
            ' result clears the inputs instead.
            Call BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)                                '繫結datagrid

            '設定狀態的處理
            ViewState("strWorkStatus") = "" '先清除
            DataGrid1.DataBind()
            If DataGrid1.Items.Count > 0 Then

                Call CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"

                '抓取單筆詳細資料
                Call GetCurrentData(CInt(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text), DataGrid1.Items(DataGrid1.SelectedIndex).Cells(14).Text, Nothing, Nothing)
            Else
                Call TxtClear(False)                 '清除所有控制項資料
            End If

        ElseIf ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            ' Outside add and edit, a newly added number is moved to and then reset. Otherwise the
            ' selected row is reloaded.
            If DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()                '檢查DataGrid1的索引值是否合理
                ' intAddAcmNo is an Integer, so comparing it with Nothing means comparing with 0.
                ' A new number of 0 counts as no new entry.
                If intAddAcmNo <> Nothing Then
                    Call MoveToCurrentData(intAddAcmNo, Nothing, Nothing, Nothing, 0, 0)
                    intAddAcmNo = Nothing
                Else
                    Call GetCurrentData(CInt(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text), DataGrid1.Items(DataGrid1.SelectedIndex).Cells(14).Text, Nothing, Nothing)
                End If
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"

            Else
                Call TxtClear(False)
            End If
            ViewState("strWorkStatus") = "" '先清除
        Else
            ' During add or edit the inputs stay as typed, and only the selected row is marked.
            If DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()                '檢查DataGrid1的索引值是否合理
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            End If
        End If

        If objCtrl2 IsNot Nothing Then
            ' Val gives 0 for an empty or non-numeric tooltip. For example, "123" gives 123, and
            ' "" gives 0.
            objCtrl2.SetWorkStatus = ViewState("strWorkStatus")
            objCtrl2.SetDefAcmNo = CInt(Val(TBAcmWordNum.ToolTip))
        End If

        ' This runs again because the work status and the current record may have changed since
        ' Page_Load.
        Call SetAllCtrlVariable()


    End Sub

    Private Sub FrmCaseApply_PreRenderComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRenderComplete
        ' Button states are recalculated only when the form is neither adding nor editing.
        If ViewState("strWorkStatus") <> "add" Then
            If ViewState("strWorkStatus") <> "edit" Then
                Call CheckBtnFun()

            End If
        End If
        If TBAcmWordNum.ToolTip <> "" Then
            ' The frame address is built only when the tooltip holds a number. For example, year
            ' 113 with tooltip "45" gives acmYear=113&acmno=45.
            strPassFrameSrc = "../UI.Comm.Web/FrmPassData.aspx?acmYear=" & intDefYear & "&acmno=" & Val(TBAcmWordNum.ToolTip)
        End If
        '增加列印 權限控制 begin
        With DataGrid1
            ' An empty grid disables printing. Outside add and edit printing is enabled, and
            ' otherwise its state is left as it is.
            If DataGrid1.Items.Count = 0 Then
                BtnPrint1.Disabled = True
            ElseIf ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
                BtnPrint1.Disabled = False
            End If
        End With
        '增加列印 權限控制 end

        If strAllowAdd = "0" Then BtnAdd.Enabled = False

        ' The page's handlers are removed before the references are cleared. RemoveHandler does
        ' nothing when the handler was never attached.
        If objCtrl3 IsNot Nothing Then RemoveHandler objCtrl3.GetAcmProdFac, AddressOf SetAllAcmProdFac
        If objCtrl3 IsNot Nothing Then RemoveHandler objCtrl3.GetCBStatus, AddressOf SetCBStatus
        If objCtrl3 IsNot Nothing Then RemoveHandler objCtrl3.SetQuotFlag, AddressOf SetQuotFlag
        If objCtrl2 IsNot Nothing Then RemoveHandler objCtrl2.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj '傳回日期給控制項記錄。 
        If objCtrl2 IsNot Nothing Then RemoveHandler objCtrl2.GetSuppliemtAcmNo, AddressOf GetSuppliemtAcmNo
        If objCtrl2 IsNot Nothing Then RemoveHandler objCtrl2.GetTopWordNum, AddressOf GetTopWordNum  '取得主辦會辦單之單號
        If objCtrl2 IsNot Nothing Then RemoveHandler objCtrl2.GetAcmWordNum, AddressOf SetCtrlAcmWordNum  '要設定appctrl的變數同時傳回appctrl要顯示的變數內容

        ' Only controls 1 to 3 are disposed. The references to control 7 are only cleared, and
        ' controls 4 and 5 are left untouched.
        If objTmpCtrl1 IsNot Nothing Then objTmpCtrl1.Dispose()
        If objTmpCtrl2 IsNot Nothing Then objTmpCtrl2.Dispose()
        If objTmpCtrl3 IsNot Nothing Then objTmpCtrl3.Dispose()
        objTmpCtrl1 = Nothing : objTmpCtrl2 = Nothing : objTmpCtrl3 = Nothing
        objCtrl1 = Nothing : objCtrl2 = Nothing : objCtrl3 = Nothing

        objTmpCtrl7 = Nothing : objCtrl7 = Nothing


    End Sub

#End Region
    ''' <summary>
    ''' The tooltip is stored as "name｜datetime", so name "A" and time "T" give "A｜T". With an empty
    ''' name the date time keeps its separator ("｜T"); with no date time only the name is stored.
    ''' </summary>
    Private Sub SetQuotFlag(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String, ByRef parPassMemo As String, ByRef parPassMoney As Double)
        '顯示代收人與日期時間 

        If parQuot = "1" Then
            CBSecrearyFlag.Checked = True
            CBSecrearyFlag.ToolTip = parUserName & ""
            If parDateTime <> "" Then CBSecrearyFlag.ToolTip &= "｜" & parDateTime
        Else
            ' Clearing the tooltip makes SetCBStatus treat the next check as a fresh entry by the
            ' login user.
            CBSecrearyFlag.Checked = False
            CBSecrearyFlag.ToolTip = ""
        End If

        ' Button availability depends on the checkbox, so it is recalculated after every change.
        Call CheckBtnFun()

    End Sub

    ''' <summary>
    ''' The ByRef parameters are outputs. The caller receives "1" with a name and time when the box
    ''' is checked, and "0" with empty strings otherwise.
    ''' </summary>
    Private Sub SetCBStatus(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String)
        '上傳代收人與日期時間
        If CBSecrearyFlag.Checked = True Then
            parQuot = IIf(CBSecrearyFlag.Checked = True, "1", "0")
            If CBSecrearyFlag.ToolTip = "" Then
                ' An empty tooltip means no earlier recipient exists, so the login user and the
                ' current time are reported. Date.Now becomes a string in the current culture's
                ' format.
                parUserName = strLoginUserName
                parDateTime = Date.Now
            Else
                ' A separator at position 0 means an empty user name. Without one, the whole
                ' tooltip is the user name and the time is left empty.
                If CBSecrearyFlag.ToolTip.IndexOf("｜") >= 0 Then    '代表上方已有代收人與日期
                    Dim strssary() As String
                    ' For example, "A｜T" splits into "A" and "T". If the time itself contained
                    ' "｜", only the first two parts would be used.
                    strssary = CBSecrearyFlag.ToolTip.Split("｜"c)
                    parUserName = strssary(0)
                    parDateTime = strssary(1)
                Else '代表上方只有一筆資料----代收人
                    parUserName = CBSecrearyFlag.ToolTip
                    parDateTime = ""

                End If

            End If

        Else
            parQuot = "0"
            parUserName = ""
            parDateTime = ""
        End If

    End Sub

    ''' <summary>
    ''' The mark date is returned as the raw textbox text, without validation.
    ''' </summary>
    Private Sub SetAcmMarkDateForObj(ByRef parAcmMarkDate As String)
        parAcmMarkDate = TBAcmMarkDate.Text
    End Sub

    ''' <summary>
    ''' Four values are copied from objCtrl1 to objCtrl3. Nothing happens when either control is
    ''' absent.
    ''' </summary>
    Private Sub SetAllAcmProdFac()
        If objCtrl3 IsNot Nothing Then
            If objCtrl1 IsNot Nothing Then
                objCtrl3.strAcmProdFac1 = objCtrl1.GetAcmProdFac1
                objCtrl3.strAcmProdFac2 = objCtrl1.GetAcmProdFac2
                objCtrl3.strAcmProdFac3 = objCtrl1.GetAcmProdFac3
                objCtrl3.strAcmProdFac = objCtrl1.GetAcmProdFac
            End If
        End If
    End Sub

End Class
