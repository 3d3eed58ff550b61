Imports System.Data.SqlClient
Imports DB.BaseSql.DAT
Imports DB.Base.BIZ
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports AppCtrls

''' <summary>
''' Lists expenditure records of the session's default year in a paged, sortable DataGrid and edits
''' the selected record through two user controls, one for the main data and one for the visa data,
''' which are loaded at InitComplete and talk back through type-level events. A single ViewState
''' value, "strWorkStatus", drives the page: button handlers set it to add, edit, search, cancel,
''' save, Delete or Print, and may assign a new grid data source. PreRender then binds the grid,
''' picks and clamps the selected row and copies its key fields into the header text boxes.
''' PreRenderComplete sets the buttons and detaches the events. The MenuID query string selects a
''' menu mode string that sets the maintenance mode, the kind filters, the unit filter column and
''' the power check. Saves, deletes and pass-flag changes run both controls' data calls inside one
''' SqlTransaction.
''' </summary>
Public Class FrmCaseBid
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Typed reference to the main user control; it is set in InitComplete and cleared again in
    ''' PreRenderComplete, so it is only valid between those two events.
    ''' </summary>
    Private objCtrl1 As UCActMain2
    Private objCtrl3 As UCActVisa2
    ''' <summary>
    ''' Holds the untyped result of LoadControl; the initial New Object is replaced before any use.
    ''' </summary>
    Private objTmpCtrl1 As Object = New Object
    Private objTmpCtrl3 As Object = New Object
    ''' <summary>
    ''' Year and month come from the session on every request and are passed to both user controls
    ''' and to every grid query.
    ''' </summary>
    Private intDefYear As Integer
    Private intDefMonth As Integer

    ''' <summary>
    ''' Set by BindGrid1Data after a new DataSource is assigned, so the grid is bound once in
    ''' PreRender after all event handlers have run.
    ''' </summary>
    Private BindFlag As Boolean = False '是否重新BindGrid2Data
    Private strDefKidNum As String '直接用最後的類別代號去預設
    Private strDefKidNumNot As String '直接用最後的類別的代號去篩選
    ''' <summary>
    ''' Taken from the "mod" entry of the menu mode; "2" shows every department, lets CBAccPassFlag
    ''' be edited and runs AccPassProcess on save.
    ''' </summary>
    Public strModFlag As String
    ''' <summary>
    ''' Keys of a record just added, captured in BtnSave_Click; a nonzero intAddAcmNo makes
    ''' PreRender move to that record and reset it to 0 in the same request.
    ''' </summary>
    Private intAddAcmNo As Integer, intAddAcmNo1 As Integer
    Private strDefUserNo As String
    Private strDefUserName As String
    Private strDefUserLevel As String
    Private strDefDepNo As String
    Private strDefDepName As String
    Private strDefRankNo As String
    Private strDefTeamNo As String
    Private strDefTeamName As String
    Private strLoginDepNo As String
    Private strLoginUserName, strLoginUserNo As String
    Private strLoginDepName As String
    ''' <summary>
    ''' Set through the main control's DDLAcmNo2_ChangeEven event and sent back to that control in
    ''' SetAllCtrlVariable.
    ''' </summary>
    Public bolDDLAcmNo2Flag As Boolean
    Private strLockDate As String
    Private strListDepKind As String = "1" '清單的單位種類
    ''' <summary>
    ''' "0" makes DDLSortDep filter by work unit, any other value by budget unit.
    ''' </summary>
    Private strLoadSortDepFlag As String = "0"
    ''' <summary>
    ''' A usePowerNo of 0 is sent to the power check as 1.
    ''' </summary>
    Private intUsrNo As Integer = 0, intUsePowerNo As Integer = 0
    ''' <summary>
    ''' "1" makes the visa control show next-year data.
    ''' </summary>
    Private strDefNextYearFlag As String = ""
    ''' <summary>
    ''' "1" makes add, edit and delete first call CheckActNotPowerCnt and refuse when it returns a
    ''' count above 0.
    ''' </summary>
    Private strchkPowerFlag As String

    ''' <summary>
    ''' The controls are added here, before view state is loaded, so on postback they get their
    ''' posted values and view state back like declared controls.
    ''' </summary>
    Private Sub FrmCaseBid_InitComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.InitComplete
        objTmpCtrl1 = LoadControl("..\AppCtrls\CtrlsAct\UCActMain2.ascx")
        objTmpCtrl3 = LoadControl("..\AppCtrls\CtrlsAct\UCActVisa2.ascx")
        objCtrl1 = CType(objTmpCtrl1, UCActMain2)
        objCtrl3 = CType(objTmpCtrl3, UCActVisa2)
        PlaceHolder1.Controls.Add(objCtrl1)
        PlaceHolder3.Controls.Add(objCtrl3)
        '自訂Delegate
        AddHandler UCActVisa2.GetCurrentAcmNo2Val, AddressOf GetCurrentAcmNo2Val
        ' These events are raised through the control types, not instances, so each request
        ' subscribes its own page here and must unsubscribe in PreRenderComplete; otherwise a
        ' finished page would stay attached and be called by later requests.
        AddHandler UCActMain2.DDLAcmNo2_ChangeEven, AddressOf SetDDLAcmNo2Flag
        AddHandler UCActMain2.GetAllSessionData_Even, AddressOf SetAllCtrlVariable
        AddHandler UCActVisa2.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        AddHandler UCActMain2.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        AddHandler UCActMain2.SetVisaTypeVal, AddressOf SetVisaTypeVal
        AddHandler UCActVisa2.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj

    End Sub

    ''' <summary>
    ''' Called by the main control; only the secretary and account-pass values are applied here, so
    ''' the document, separate and allowance arguments have no effect on this page.
    ''' </summary>
    Private Sub SetVisaTypeVal(ByVal parDocFlag As Boolean, ByVal parSeparateFlag As Boolean, ByVal parAllowanceFlag As Boolean, ByVal parSecrearyFlag As Boolean, ByVal parAccPassFlag As Boolean _
            , ByVal parAccPassEnable As Boolean, ByVal parSecrearyEnable As Boolean)
        Me.CBSecrearyFlag.Checked = parSecrearyFlag
        Me.CBSecrearyFlag.Enabled = parSecrearyEnable '經費別是"半自動"那個經費別，才可人工勾選
        Me.CBAccPassFlag.Checked = parAccPassFlag
        Me.CBAccPassFlag.Enabled = parAccPassEnable '結案的屬性，只有總務才會有編輯的權限
    End Sub

    ''' <summary>
    ''' Only ever disables; passing False leaves a button as it is, so turning buttons back on is
    ''' left to CheckBtnFun and BtnSaveStatus.
    ''' </summary>
    Private Sub SetBtnEnabledByVisaMoney(Optional ByVal parAddFlag As Boolean = False, Optional ByVal parEditFlag As Boolean = False, Optional ByVal parDelFlag As Boolean = False)
        If parAddFlag Then Me.BtnAdd.Enabled = False
        If parEditFlag Then Me.BtnEdit.Enabled = False
        If parDelFlag Then Me.BtnDelete.Enabled = False
    End Sub

    Private Sub SetDDLAcmNo2Flag(ByVal parFlag As Boolean)
        bolDDLAcmNo2Flag = parFlag
    End Sub

    ''' <summary>
    ''' Lets the visa control ask for the mark date through a ByRef argument, answered from the main
    ''' control.
    ''' </summary>
    Private Sub SetAcmMarkDateForObj(ByRef parAcmMarkDate As String)
        parAcmMarkDate = objCtrl1.GetAcmMarkDate
    End Sub

    ''' <summary>
    ''' Pushes the main control's current acmNo2 into the visa control when that control asks for
    ''' it.
    ''' </summary>
    Private Sub GetCurrentAcmNo2Val()
        objCtrl3.SetDefAcmNo2 = objCtrl1.GetAcmNo2Val
    End Sub

    ''' <summary>
    ''' Runs on every request: reads session values, parses the menu mode and, on the first request
    ''' only, sets up buttons and filters and queues the first grid binding.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strMenuID As String
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1)     ' 表示 編制預算(編擬動支)
        intDefYear = Session("Default_Year")       '預設的年度
        intDefMonth = Session("Default_Month")       '預設的屬於的月份
        intDefYear = Session("Default_Year")       '預設的年度
        intDefMonth = Session("Default_Month")       '預設的屬於的月份
        strDefDepNo = Session("Default_UnitNo") '代入預設單位的值
        strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo")
        strDefTeamNo = Session("default_TeamNo")
        strDefTeamName = Session("default_TeamName")
        strDefUserLevel = Session("default_Level")
        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")
        strLockDate = Session("LockDate")
        ' atoi turns the session and request values into integers for the power check.
        intUsrNo = ToolsFun.StrFun.atoi(HttpContext.Current.Session("default_UserSysNo"))
        intUsePowerNo = ToolsFun.StrFun.atoi(DB.sysMenu.DAT.sysMenuBZ.Request("usePowerNo", True))

        strMenuID = Request.QueryString("MenuID")

        ' In Visual Basic a string compared with Nothing is compared with an empty string, so a
        ' missing and an empty MenuID both reach the refusal branch.
        If strMenuID <> Nothing Then
            Dim dr As Collections.SortedList = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(strMenuID, Nothing)
            ' An empty PK_MnuNo means no menu row was found for this MenuID; Response.End stops
            ' the request after the message.
            If dr("PK_MnuNo") & "" = "" Then
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                Dim Aryparam() As String
                Dim intI As Integer
                ' mnuMode is "key=value" pairs joined by "&"; for example "mod=2&chkPower=1" sets
                ' strModFlag to "2" and strchkPowerFlag to "1". The keys mod, NextYearFlag,
                ' LoadSortDepFlag and chkPower are matched ignoring case, AcmKidNum and
                ' AcmKidNumNot with exact case.
                Aryparam = Split(dr("mnuMode") & "", "&")
                For intI = 0 To UBound(Aryparam)
                    If LCase(Split(Aryparam(intI), "=")(0)) = "mod" Then
                        strModFlag = Split(Aryparam(intI), "=")(1)
                    ElseIf Split(Aryparam(intI), "=")(0) = "AcmKidNum" Then
                        strDefKidNum = Split(Aryparam(intI), "=")(1)
                    ElseIf Split(Aryparam(intI), "=")(0) = "AcmKidNumNot" Then
                        strDefKidNumNot = Split(Aryparam(intI), "=")(1)
                    ElseIf LCase(Split(Aryparam(intI), "=")(0)) = LCase("NextYearFlag") Then
                        strDefNextYearFlag = Split(Aryparam(intI), "=")(1)
                    ElseIf LCase(Split(Aryparam(intI), "=")(0)) = LCase("LoadSortDepFlag") Then
                        strLoadSortDepFlag = Split(Aryparam(intI), "=")(1)
                    ElseIf LCase(Split(Aryparam(intI), "=")(0)) = LCase("chkPower") Then '決行使用權是否管控
                        strchkPowerFlag = Split(Aryparam(intI), "=")(1)
                    End If
                Next
            End If
        Else

            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()

        End If
        If Not IsPostBack Then
            '刪除時的確認事項
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")
            ' The postback reference is called explicitly after DisableAfterSubmit, so the save
            ' still posts back even when that script disables the button.
            BtnSave.Attributes.Add("onclick", "DisableAfterSubmit();" & Page.GetPostBackEventReference(BtnSave) & ";")
            '設定DropDownList的預設index值


            DDLSortMonth.SelectedIndex = intDefMonth


            ' Mode "2" lists all departments with a "......" first item and preselects the default
            ' unit; other modes offer only the user's own unit as the single item.
            If strModFlag = "2" Then
                ToolsFun.WebDDListFun.SetItems(DDLSortDep,
                    DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Date.Today,
                                               0, False, Nothing, Nothing), "......", Nothing, False, True)
                DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortDep.Items, strDefDepNo, False)
            Else
                Dim item As New ListItem
                item.Text = strDefDepName
                item.Value = strDefDepNo
                DDLSortDep.Items.Clear()
                DDLSortDep.Items.Add(item)
            End If

            ' BtnSaveStatus puts the buttons into browse state; BindGrid1Data only assigns the
            ' data source, and PreRender does the binding.
            Call BtnSaveStatus()
            BindGrid1Data(, , , , , , , , , , 2)

        End If
        ' Runs on every request after the menu mode is parsed, so the controls get current values
        ' before their own events; PreRender runs it again after the handlers have changed status
        ' or selection.
        Call SetAllCtrlVariable()
        '所有CS端變數才能傳至JS中運算
        TBModFlag.Value = strModFlag    '維護模式用來傳至JS運算
    End Sub

    ''' <summary>
    ''' Central dispatch on strWorkStatus after the button handlers: search reloads and selects the
    ''' first row, add and edit only mark the row, and every other status reloads the selected row
    ''' or the row just added.
    ''' </summary>
    Private Sub FrmCaseBid_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Binds the data source assigned by BindGrid1Data earlier in this request.
        If BindFlag Then
            DataGrid1.DataBind()
            BindFlag = False
        End If
        If Me.ViewState("strWorkStatus") = "search" Then
            '查詢的時候
            BindGrid1Data(, , , , , , , , , , "2")
            Me.ViewState("strWorkStatus") = ""
            DataGrid1.DataBind()
            If DataGrid1.Items.Count > 0 Then
                ' CheckGrid1IndexValide turns the -1 left by ClearGrid1Index into 0, so the first
                ' row becomes selected; "V" in column 0 marks it.
                Call CheckGrid1IndexValide()
                '進查詢畫面, 就是刪除時, 
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                ' Cells 2, 11 and 4 of the selected row hold the acmNo, acmNo1 and word number
                ' used to reload that single record into the header fields.
                Call GetCurrentData(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(11).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(4).Text)
            Else
            End If
        ElseIf Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            'cancel,delete 
            If DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()
                ' intAddAcmNo is only nonzero when BtnSave_Click saved a new record in this same
                ' request, so the grid pages to that new record.
                If intAddAcmNo <> 0 Then '新增時，將findsql的值代入
                    Call MoveToCurrentData(intAddAcmNo, intAddAcmNo1) '找到新增的資料
                    intAddAcmNo = 0
                Else
                    Call GetCurrentData(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(11).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(4).Text)
                End If
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            Else
                Call TxtClear() '如果沒有資料的時候
            End If
            ' Clearing the status returns the page to browse mode for the next request.
            Me.ViewState("strWorkStatus") = ""
        Else 'add
            '為解決查詢完 再做新增會有bug，所以有下面這段
            If DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            End If
        End If

        ' Sends the final status and selection to the controls before they render.
        Call SetAllCtrlVariable()
    End Sub

    ''' <summary>
    ''' Button states are recalculated only in browse mode; in add and edit, BtnAddStatus has
    ''' already set them.
    ''' </summary>
    Private Sub FrmCaseBid_PreRenderComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRenderComplete
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            Call CheckBtnFun()
        End If

        ' Undoes every AddHandler made in InitComplete, one for one, so no type-level event keeps
        ' this page.
        RemoveHandler UCActVisa2.GetCurrentAcmNo2Val, AddressOf GetCurrentAcmNo2Val
        RemoveHandler UCActMain2.DDLAcmNo2_ChangeEven, AddressOf SetDDLAcmNo2Flag
        RemoveHandler UCActMain2.GetAllSessionData_Even, AddressOf SetAllCtrlVariable
        RemoveHandler UCActVisa2.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        RemoveHandler UCActMain2.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        RemoveHandler UCActMain2.SetVisaTypeVal, AddressOf SetVisaTypeVal
        RemoveHandler UCActVisa2.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj

        objTmpCtrl1.Dispose()
        objTmpCtrl3.Dispose()
        objTmpCtrl1 = Nothing
        objTmpCtrl3 = Nothing
        objCtrl1 = Nothing
        objCtrl3 = Nothing

    End Sub


    ''' <summary>
    ''' Copies page state into both controls. The acmNo is read back from TBAcmWordNum.ToolTip,
    ''' where ShowGridSelectData stored it, and Val turns an empty ToolTip into 0.
    ''' </summary>
    Private Sub SetAllCtrlVariable()
        With objCtrl1
            .SetWorkStatus = CStr(Me.ViewState("strWorkStatus"))
            .SetDefYear = intDefYear
            .SetDefMonth = intDefMonth
            .SetDefAcmNoPrv = Val(TBAcmWordNum.ToolTip)  '若單位申購, 則有值
            .strCtrlAcmKidNum = strDefKidNum
            .strCtrlModFlag = strModFlag
            ' The selected index is checked against the row count before reading cell 11, so a
            ' cleared selection (-1) or an emptied page sends 0 instead.
            If DataGrid1.SelectedIndex > -1 AndAlso DataGrid1.SelectedIndex < DataGrid1.Items.Count Then
                .intCtrlAcmNo1 = Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(11).Text)
            Else
                .intCtrlAcmNo1 = 0
            End If
            .strCtrlStageFlag = "1"
            .bolDDLAcmNo2Flag = bolDDLAcmNo2Flag
            .strCtrlDefWorkDepNo = strDefDepNo
            .strCtrlLoginDepNo = strLoginDepNo
            .strCtrlLoginUserName = strLoginUserName
            objCtrl1.strAccPassFlag = IIf(CBAccPassFlag.Checked, "1", "0")
            .strDefUserLevel = strDefUserLevel
        End With
        ' For the visa control SetDefAcmNo1 is first set from the main control's acmNo2, then
        ' replaced by the selected row's cell 11 or 0, so the grid value is the one that stays.
        With objCtrl3  '設定傳到objCtrl1的變數
            .SetWorkStatus = CStr(Me.ViewState("strWorkStatus"))
            .SetDefYear = intDefYear
            .SetDefMonth = intDefMonth
            .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
            .SetDefAcmNoPrv = Val(TBAcmWordNum.ToolTip)
            .strCtrlAcmKidNum = strDefKidNum
            .strCtrlModFlag = strModFlag
            .SetDefAcmNo1 = objCtrl1.GetAcmNo2Val
            .bolCtrlShowNextYearFlag = IIf(strDefNextYearFlag = "1", True, False)
            .intCtrlAcmWordNum = TBAcmWordNum.Text
            .strCtrlStageFlag = "1"
            If DataGrid1.SelectedIndex > -1 AndAlso DataGrid1.SelectedIndex < DataGrid1.Items.Count Then
                .SetDefAcmNo1 = Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(11).Text)
            Else
                .SetDefAcmNo1 = 0
            End If
            .SetDefAcmNo2 = objCtrl1.GetAcmNo2Val
        End With
    End Sub
    '檢查index的值是否合理
    Private Sub CheckGrid1IndexValide()
        ' Clamps the selection into the rows on the current page: with 5 rows an index of 7
        ' becomes 4 and -1 becomes 0. With no rows it ends at 0, so callers check Items.Count
        ' first.
        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0
        End If
    End Sub

    '按下add, edit時, 按鈕是否要顯示
    Private Sub CheckBtnFun()
        ' Mode "2" with a user level of 2 or less enables Add and Edit without the row checks
        ' below; Delete keeps its current state.
        If strModFlag = "2" AndAlso CDbl(strDefUserLevel) <= 2 Then
            BtnAdd.Enabled = True
            BtnEdit.Enabled = True
        Else
            '原本，已結案，不能再執行後勤修改，其他則各依所屬單位修改( 用行號結案旗標, 若有則鑑別檔未結 )
            If CBAccPassFlag.Checked AndAlso strModFlag <> "2" Then
                BtnEdit.Enabled = False
                BtnDelete.Enabled = False
            Else
                BtnEdit.Enabled = True
                BtnDelete.Enabled = True
            End If
            ' With no valid selection nothing can be acted on, so all three buttons are disabled.
            If DataGrid1.SelectedIndex >= 0 And DataGrid1.SelectedIndex < DataGrid1.Items.Count Then
                'cklevel 內含cklevel,strdefcklevel
                If Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(12).Text) > 0 Then
                    BtnAdd.Enabled = False
                    BtnDelete.Enabled = False
                    BtnEdit.Enabled = False
                Else '原有的權限
                    BtnAdd.Enabled = True
                End If
            Else
                BtnAdd.Enabled = False
                BtnEdit.Enabled = False
                BtnDelete.Enabled = False
            End If
            ' The visa control has the last say over Add, whatever the checks above decided.
            If objCtrl3.bolAllowAddFlag = False Then
                BtnAdd.Enabled = False   '再除去UCActVisa2的worklevel
            End If
        End If
    End Sub


    '取得目前的日期所相關的單一資料, Index所指之資料, 再人工NextPage至此Index
    Private Sub GetCurrentData(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        ' Loads only the record matching the keys, with stage flag 3, and shows its first row in
        ' the header fields; the grid's data source and selection are left alone.
        Dim dt As New DataTable
        dt = LoadGrid1Data(parAcmNo, parAcmNo1, parAcmWordNum, , , , , , parWhereTxt, parOrderTxt, 3)
        With dt
            If .Rows.Count > 0 Then
                ShowGridSelectData(dt.Rows(0))
            End If
            .Dispose()
        End With
    End Sub

    '移動到目前的日期所相關的單一資料, 取出第一筆資料
    Private Sub MoveToCurrentData(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        ' Reloads the full filtered list with stage flag 2, finds the target row and turns its
        ' position into page and index; with PageSize 10, row 23 gives page 2, index 3.
        Dim intI As Integer
        Dim dt As New DataTable
        '因為日期帶不進，所以不用日期去找

        If strLoadSortDepFlag = 0 Then
            dt = LoadGrid1Data(, , , , DDLSortMonth.SelectedValue, DDLSortDep.SelectedValue, , , FrmSearch.FindWhere(TBFindSql.Value), , 2)
        Else
            dt = LoadGrid1Data(, , , , DDLSortMonth.SelectedValue, , DDLSortDep.SelectedValue, , FrmSearch.FindWhere(TBFindSql.Value), , 2)
        End If
        With dt
            If .Rows.Count > 0 Then
                For intI = 0 To dt.Rows.Count - 1
                    ' A positive acmNo looks up by year, acmNo and acmNo1; otherwise a word-number
                    ' prefix is used.
                    If parAcmNo > 0 Then '代入所找的專案編號，以其為找資料的依據
                        If dt.Rows(intI).Item("acmYear") = intDefYear And dt.Rows(intI).Item("acmNo") = parAcmNo And dt.Rows(intI).Item("acmNo1") = parAcmNo1 Then
                            DataGrid1.DataSource = dt
                            DataGrid1.SelectedIndex = intI Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = intI \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            ShowGridSelectData(.Rows(intI))
                            Exit For
                        End If
                    ElseIf parAcmWordNum <> Nothing Then
                        ' Builds "acmWordNum-acmNo1" and compares only as many leading characters
                        ' as were typed; for a row with word number "X12" and acmNo1 3, typing
                        ' "X12" or "X12-3" both match.
                        If Left(dt.Rows(intI).Item("acmWordNum") & "-" & Val(dt.Rows(intI).Item("acmNo1")), Len(parAcmWordNum)) = parAcmWordNum Then
                            DataGrid1.DataSource = dt
                            DataGrid1.SelectedIndex = intI Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = intI \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            ShowGridSelectData(.Rows(intI))
                            Exit For
                        End If
                    End If
                    ' Exit For leaves the loop on a match before this test, so the message appears
                    ' only when no row matched; an empty table shows no message.
                    If intI = dt.Rows.Count - 1 Then
                        Call ToolsFun.WebMsgFun.Show("找不到該筆資料。")
                    End If
                Next

            End If

            .Dispose()
        End With

    End Sub

    ''' <summary>
    ''' Fills the header fields from one row. The ToolTip of TBAcmWordNum keeps the record's acmNo
    ''' across postbacks, and many methods read it back as the current key.
    ''' </summary>
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        TBAcmWordNum.Text = parRow("acmWordNum") & ""
        TBAcmWordNum.ToolTip = parRow("acmNo") & ""
        TBWordSubNum.Text = parRow("acmWordNumSubNo") & ""
        TBAcmMarkDate.Text = BaseBiz.WDateToCDate(parRow("acmMarkDate") & "")
        ' "#,0" groups thousands and drops decimals with rounding, so 1234567.8 shows as
        ' 1,234,568.
        TBAcmMoney.Text = Format(Val(parRow("acmMoney") & ""), "#,0")
    End Sub

    '可否修改此筆資料, 此區域主為增刪查
    Private Function GetThisDataAuthory()
        Dim sqlTxt As String
        sqlTxt = " Select * From "
    End Function
    ''' <summary>
    ''' Puts the page into editing state: only Save and Cancel stay active, and filters and header
    ''' sort links are locked so the edited record stays in view.
    ''' </summary>
    Private Sub BtnAddStatus()
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Enabled = False

        ' AutoPostBack is turned off so ticking the pass flag while editing does not post back;
        ' the flag is stored by AccPassProcess when the record is saved.
        Me.CBAccPassFlag.AutoPostBack = False
        If strModFlag = "2" Then
            Me.CBAccPassFlag.Enabled = True
        Else
            Me.CBAccPassFlag.Enabled = False
        End If
        Me.CBAllowanceFlag.Enabled = False
        Me.CBDocFlag.Enabled = False
        Me.CBSeparateFlag.Enabled = False
        DDLSortMonth.Enabled = False
        DDLSortDep.Enabled = False

        DDLSortPassFlag.Enabled = False

        DisableGrid1Caption(False, 2)

        ' Stores the current page and row so DataGrid1_SelectedIndexChanged can put the selection
        ' back while editing.
        GetCurrentIndex()
    End Sub

    ''' <summary>
    ''' Returns to browse state; in mode "2" the pass flag posts back on change and is written at
    ''' once by CBAccPassFlag_CheckedChanged.
    ''' </summary>
    Private Sub BtnSaveStatus()
        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Enabled = True

        Me.CBAllowanceFlag.Enabled = False
        Me.CBDocFlag.Enabled = False
        Me.CBSeparateFlag.Enabled = False

        If strModFlag = "2" Then
            Me.CBAccPassFlag.Enabled = True
            Me.CBAccPassFlag.AutoPostBack = True
        Else
            Me.CBAccPassFlag.Enabled = False
        End If

        DDLSortMonth.Enabled = True
        DDLSortDep.Enabled = True
        DDLSortPassFlag.Enabled = True

    End Sub

    '清空控制項裡的值
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)

    End Sub

    ''' <summary>
    ''' A new item is added under the selected record, so at least one row must be present; the
    ''' selected row gives the acmNo and the default memo.
    ''' </summary>
    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        If DataGrid1.Items.Count > 0 Then
            If strchkPowerFlag = "1" Then
                '檢查是否有決行權限
                If BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(intDefYear, TBAcmWordNum.Text.Trim, 0, intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo), "Default") > 0 Then
                    Call ToolsFun.WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                    Exit Sub
                End If
            End If
            ' The status is set before the controls' AddData because SetAllCtrlVariable and
            ' PreRender read it to decide what to show.
            Me.ViewState("strWorkStatus") = "add"
            Call TxtClear(True)
            Call GetCurrentIndex()
            Call DisableGrid1LinkBtn()
            Call BtnAddStatus()
            If strModFlag = "2" Then
                Me.CBAccPassFlag.Checked = True
            Else
                Me.CBAccPassFlag.Enabled = False
            End If

            objCtrl1.SetDefAcmNoPrv = Val(TBAcmWordNum.ToolTip)
            If DataGrid1.Items.Count > 0 Then
                ' Cell 8 of the selected row is offered to the main control as the starting memo.
                objCtrl1.strSetAcmMemo = DataGrid1.Items(DataGrid1.SelectedIndex).Cells(8).Text
            End If
            objCtrl1.AddData()
            ' The visa control gets the selected acmNo and then the main control's acmNo2, read
            ' after objCtrl1.AddData so it has the value as left by that call.
            objCtrl3.SetDefAcmNo = CInt(TBAcmWordNum.ToolTip)
            objCtrl3.SetDefAcmNo2 = objCtrl1.GetAcmNo2Val
            objCtrl3.AddData()
        Else
            Call ToolsFun.WebMsgFun.Show("請點選一筆資料。")
        End If
    End Sub

    ''' <summary>
    ''' Edit needs a selection inside the current page; the power check then runs against the word
    ''' number in the header.
    ''' </summary>
    Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        Call DisableGrid1LinkBtn()
        If DataGrid1.Items.Count > 0 Then
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                Call ToolsFun.WebMsgFun.Show("請點選一筆資料。")
            Else
                If strchkPowerFlag = "1" Then
                    '檢查是否有決行權限
                    If BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(intDefYear, TBAcmWordNum.Text.Trim, 0, intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo), "Default") > 0 Then
                        Call ToolsFun.WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                        Exit Sub
                    End If
                End If
                ' Both controls switch to edit only after the status is set, because they read it
                ' through SetAllCtrlVariable.
                Me.ViewState("strWorkStatus") = "edit"
                Call BtnAddStatus()
                objCtrl1.EditData()
                objCtrl3.EditData()
            End If
        Else
            Call ToolsFun.WebMsgFun.Show("請點選一筆資料。")
        End If
    End Sub

    ''' <summary>
    ''' The "cancel" status sends PreRender into its reload branch, which puts the selected record
    ''' back into the header fields.
    ''' </summary>
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        Me.ViewState("strWorkStatus") = "cancel"
        Call DisableGrid1LinkBtn()
        Call BindGrid1Data(, , , , , , , , , , 2)
        Call BtnSaveStatus()
        objCtrl1.CancelData()
        objCtrl3.CancelData()
    End Sub

    ''' <summary>
    ''' Saves the add or edit in one transaction. On failure ("N") the main control goes back to its
    ''' add state and the page keeps its status, so the user can retry.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim strRet As String

        Call DisableGrid1LinkBtn()
        ' Returns "OK" when the input passes; any other string is the message to show.
        strRet = CheckAllInputData()
        If strRet = "OK" Then
            '儲存或是新增的動作
            If Me.ViewState("strWorkStatus") = "edit" Then
                If UpdateEditData() = "N" Then
                    objCtrl1.BtnAddStatus() '儲存失敗 重複新增
                    Exit Sub
                End If
            ElseIf Me.ViewState("strWorkStatus") = "add" Then
                If UpdateAddData() = "N" Then
                    objCtrl1.BtnAddStatus() '儲存失敗 重複新增
                    Exit Sub
                Else
                    ' Keys of the new record are kept for PreRender, which finds it with
                    ' MoveToCurrentData; ClearGrid1Index starts that search from page 0.
                    intAddAcmNo = CInt(TBAcmWordNum.ToolTip)
                    intAddAcmNo1 = CInt(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(11).Text)
                    ClearGrid1Index() '清除掉索引值 以利取最新值
                End If
            End If

            ' "save" is neither add, edit nor search, so PreRender treats it like cancel and
            ' reloads.
            Me.ViewState("strWorkStatus") = "save"
            Call BindGrid1Data(, , , , , , , , , , 2)
            Call BtnSaveStatus()
        Else
            Call ToolsFun.WebMsgFun.Show(strRet)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the selected record after the optional power check, then rebinds.
    ''' </summary>
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        If DataGrid1.Items.Count > 0 Then
            If strchkPowerFlag = "1" Then
                '檢查是否有決行權限
                If BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(intDefYear, TBAcmWordNum.Text.Trim, 0, intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo), "Default") > 0 Then
                    Call ToolsFun.WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                    Exit Sub
                End If
            End If
            Me.ViewState("strWorkStatus") = "Delete"
            Call UpdateDeleteData()
            ' When the deleted row was the only one on a page other than the first, the grid steps
            ' back a page so it doesn't land on an empty page; on page 3 with 1 row it moves to
            ' page 2.
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If
            BindGrid1Data(, , , , , , , , , , 2)
            ' An empty status makes PreRender reload the row now selected, or clear the fields
            ' when none is left.
            Me.ViewState("strWorkStatus") = ""
        Else
            Call ToolsFun.WebMsgFun.Show("無資料可刪除")
        End If
    End Sub

    ''' <summary>
    ''' Resets the unit and month filters to their first items and the pass filter to its last; the
    ''' grid is loaded in PreRender under the "search" status.
    ''' </summary>
    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        DDLSortDep.SelectedIndex = 0
        DDLSortMonth.SelectedIndex = 0
        DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1

        Me.ViewState("strWorkStatus") = "search"
        Call ClearGrid1Index()    '清除掉索引值 以利取最新值
    End Sub

    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        ' "Print" is not add, edit or search, so PreRender handles it like cancel.
        Me.ViewState("strWorkStatus") = "Print"
    End Sub

    ''' <summary>
    ''' Each row's cell 0 must hold a LinkButton as its first control; these select links work only
    ''' in browse statuses.
    ''' </summary>
    Private Sub DisableGrid1LinkBtn()
        Dim intI As Integer
        With DataGrid1
            For intI = 0 To .Items.Count - 1
                If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
                    CType(.Items(intI).Cells(0).Controls(0), LinkButton).Enabled = True
                Else
                    CType(.Items(intI).Cells(0).Controls(0), LinkButton).Enabled = False
                End If
            Next
        End With
    End Sub

    ' *******************************************************************************
    '   取出DataBase Table的資料 =>  
    '   然後將資料 Table 帶入物件 DataGrid 以顯示內容
    '   Args:
    '       parWhereTxt : 傳入DB的TableName
    '       parOrderTxt : 排序依據
    ' *******************************************************************************
    '一般用法
    Private Sub BindGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSMonth As Integer = 0, Optional ByVal parEMonth As Integer = 0, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parVisaStageFlag As String = "2")
        Dim dt As DataTable
        '這段的用意是gData1的parWhereTxt就算代入資料，這部份還是會給gDATA1.whereTxt，以便顯示正確資訊
        '若用DB.BaseSQL.Dat.BaseFun.Load1Table，則不會更改.whereTxt值
        If String.IsNullOrEmpty(parWhereTxt) Then
            ' With no where text given, the conditions held in TBFindSql are turned into the where
            ' text by FrmSearch.FindWhere, so rebinding keeps the last search.
            parWhereTxt = FrmSearch.FindWhere(TBFindSql.Value)
        End If
        ' End month, unit and order come from DDLSortMonth, DDLSortDep and TBOrderTxt, not from
        ' the caller's parEMonth and parOrderTxt.
        dt = LoadGrid1Data(parAcmNo, parAcmNo1, parAcmWordNum, parSMonth, DDLSortMonth.SelectedValue, Nothing, DDLSortDep.SelectedValue, parField, parWhereTxt, TBOrderTxt.Value, parVisaStageFlag)
        DataGrid1.DataSource = dt
        LBRecordCnt.Text = dt.Rows.Count
        BindFlag = True
    End Sub

    ''' <summary>
    ''' Builds the query for the grid. Caller month and unit arguments are replaced by DDLSortMonth
    ''' and DDLSortDep, and the kind exclusion is applied after loading.
    ''' </summary>
    Private Function LoadGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSMonth As Integer = 0, Optional ByVal parEMonth As Integer = 0, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parVisaStageFlag As String = Nothing) As DataTable
        Dim strAcmWorkUnitNo As String = ""
        Dim strAcmBgtUnitNo As String = ""
        Dim dt As DataTable
        ' Quotes in the word number are doubled, so O'X becomes 'O''X' in the condition.
        If parAcmWordNum <> "" Then parWhereTxt = parWhereTxt & " And M.acmWordNum='" & Replace(parAcmWordNum, "'", "''") & "'"
        If strLoadSortDepFlag = "0" Then
            strAcmWorkUnitNo = DDLSortDep.SelectedValue
        Else
            strAcmBgtUnitNo = DDLSortDep.SelectedValue
        End If

        dt = DB.BaseSql.DAT.BaseAct.GetAllActMainDT(intDefYear, strDefKidNum, 0, parAcmNo, parAcmWordNum, "1", parSMonth, DDLSortMonth.SelectedValue, Nothing, strAcmWorkUnitNo, strAcmBgtUnitNo, -1, 0, 0, -1, parField, parWhereTxt, parOrderTxt, 2, Nothing, Nothing, "1", "1")

        '正整數的值, 是指某一種類的經費中, 政風 與非政風辦公用品
        If strDefKidNumNot <> Nothing Then
            ' The comma list becomes an IN list: "A,B" gives NOT IN ('A','B'). ISNULL lets rows
            ' without a kind be compared as an empty string.
            If dt.Rows.Count > 0 Then dt = New DataView(dt, "  ISNULL(acmKidNum,'')  NOT IN ('" & strDefKidNumNot.Replace(",", "','") & "')", "", DataViewRowState.CurrentRows).ToTable
        End If
        Return dt
    End Function


    ''' <summary>
    ''' Makes the pager cell span 11 columns.
    ''' </summary>
    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 11)
        End If
    End Sub

    ''' <summary>
    ''' Only data rows get the date conversion, so header and pager text are left alone.
    ''' </summary>
    Protected Sub DataGrid1_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
            e.Item.Cells(3).Text = BaseBiz.WDateToCDate(e.Item.Cells(3).Text) '決行日期
        End If
    End Sub

    '自訂的DataGrid連結事件
    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        ' While adding, editing or searching, a row click is undone by restoring the index saved
        ' in GetCurrentIndex; otherwise the new selection stays and PreRender loads that row.
        If Me.ViewState("strWorkStatus") = "add" Or Me.ViewState("strWorkStatus") = "edit" Or Me.ViewState("strWorkStatus") = "search" Then
            DataGrid1.SelectedIndex = Me.ViewState("intRecNo")
        End If
    End Sub
    '自訂的DataGrid的Page值事件
    Protected Sub DataGrid1_PageIndexChanged(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        ' Paging is ignored in add, edit and search, so the grid stays on the record being worked
        ' on.
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
            DataGrid1.CurrentPageIndex = e.NewPageIndex
            BindGrid1Data(, , , , , , , , , , 2)
        End If
    End Sub

    '自訂的DataGrid1的前頭符號用
    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim i As Integer
        Dim strSortExpression, strSortChar As String
        If TBOrderTxt.Value = "" Then
            strSortExpression = e.SortExpression & " ASC"
            strSortChar = "▲"
        Else
            If TBOrderTxt.Value.IndexOf(e.SortExpression) >= 0 Then
                '若SortExpression此值存在TBOrderTxt中, 則先將原欄位符號消除, 並判斷目前欄位符號以決定Desc或是Asc
                If TBOrderTxt.Value.IndexOf("ASC") > 0 Then
                    strSortExpression = e.SortExpression & " DESC"
                    strSortChar = "▼"
                Else
                    strSortExpression = e.SortExpression & " ASC"
                    strSortChar = "▲"
                End If
            Else
                strSortExpression = e.SortExpression & " ASC"
                strSortChar = "▲"
            End If
        End If
        '每一欄位都消除Header的上下三角形符號（都變成"" 或是原值）
        For i = 0 To DataGrid1.Columns.Count - 1
            DataGrid1.Columns(i).HeaderText = Replace(DataGrid1.Columns(i).HeaderText, "▼", "", 1, -1, CompareMethod.Binary)
            DataGrid1.Columns(i).HeaderText = Replace(DataGrid1.Columns(i).HeaderText, "▲", "", 1, -1, CompareMethod.Binary)
            If DataGrid1.Columns(i).SortExpression = e.SortExpression Then
                '若索引欄位與傳入sortExpression值相同時, 加上新的上下三角形符號
                DataGrid1.Columns(i).HeaderText = DataGrid1.Columns(i).HeaderText + strSortChar
            End If
        Next
        TBOrderTxt.Value = strSortExpression
        Call BindGrid1Data(, , , , , , , , , , 2)
    End Sub

    '把目前所在資料列存入ViewState
    Private Sub GetCurrentIndex()
        ' intRecNo is read back by DataGrid1_SelectedIndexChanged during add, edit and search.
        Me.ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        Me.ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

    '設定目前顯示第一頁,索引值=-1
    Private Sub ClearGrid1Index()
        ' The -1 index is later clamped to 0 by CheckGrid1IndexValide in PreRender.
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Disables the LinkButtons in the cells of the second row of the grid's rendered table, from
    ''' parBColIndex on. A cell without a LinkButton throws when cast, and the empty Catch skips it.
    ''' </summary>
    Private Sub DisableGrid1Caption(ByVal parStatus As Boolean, Optional ByVal parBColIndex As Integer = 1)
        Dim intI As Integer
        With DataGrid1
            With .Controls(0).Controls(1)
                For intI = parBColIndex To .Controls.Count - 1
                    Try
                        CType(.Controls(intI).Controls(0), LinkButton).Enabled = False
                    Catch ex As Exception
                    End Try
                Next
            End With
        End With
    End Sub

    '檢查輸入的資料文字是否有法
    Private Function CheckAllInputData()
        Dim parMesg As String
        Dim bolMoneyProcess As Boolean = False
        If objCtrl1.GetAcmMoney <> objCtrl3.GetAllActVisaMoney Then
            '因為需要計算餘額，所以在存檔前一定會把本動支的值寫入到另一個DB
            objCtrl1.setAcmMoney = objCtrl3.GetAllActVisaMoney
        End If

        If parMesg = "" Then
            parMesg = "OK"
        End If

        Return parMesg
    End Function
    '存入資料
    Private Function UpdateDeleteData() As String
        Dim Retcn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        Retcn.Open()
        Dim Retcm = Retcn.CreateCommand
        Retcm.CommandType = CommandType.Text
        Dim RetTrans As SqlClient.SqlTransaction
        RetTrans = Retcn.BeginTransaction
        Retcm.Connection = Retcn
        Retcm.Transaction = RetTrans
        Try
            '依照底下次序，等同先修改2->1->主->副
            objCtrl1.DeleteData(, RetTrans) '因為刪除的時候，若明細行沒刪除，則action會刪不掉
            objCtrl3.DeleteData(, RetTrans)
            ' Val turns the setting into a number, then back into a string: "1.0" gives "1", and a
            ' missing setting gives "0".
            Dim AutoBidLeftToBudget As String = Val(System.Configuration.ConfigurationSettings.AppSettings("AutoBidLeftToBudget") & "")
            '自-動顯示金,值歸到預算,檢查
            If AutoBidLeftToBudget = "1" Then
                Dim tmpAct1No As Integer = 0
                ' The acmNo1 comes from the LBdgAcmNo1 label of the selected row, or 0 when the
                ' row has no such label.
                Dim tmpLbdgAct1No As System.Web.UI.WebControls.Label = CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBdgAcmNo1"), System.Web.UI.WebControls.Label)
                If tmpLbdgAct1No IsNot Nothing Then tmpAct1No = Val(tmpLbdgAct1No.Text)
                Dim sortedlistOld As SortedList = DB.ActFun.DAT.AutoBidAdjToBgt.GetOldAutoBidToBgtData(intDefYear, TBAcmWordNum.ToolTip, tmpAct1No, 0, Nothing, Retcn, Retcm, RetTrans)
                Call DB.ActFun.DAT.AutoBidAdjToBgt.DeletegbgtBudget(intDefYear, TBAcmWordNum.ToolTip, tmpAct1No, objCtrl1.GetAcmNo2Val, Retcn, Retcm, RetTrans)
                Call DB.ActFun.DAT.AutoBidAdjToBgt.ChkOverBgtByBidToBgt(sortedlistOld, intDefYear, Retcn, Retcm, RetTrans)
            End If

            RetTrans.Commit()
            Return "Y"
        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            Retcm.Dispose()
            Retcn.Close()
            Retcn.Dispose()
        End Try
    End Function
    '存入資料
    Private Function UpdateEditData() As String
        '存入資料
        Dim Retcn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        ' Same pattern as UpdateDeleteData: both controls save inside one transaction, mode "2"
        ' writes the pass flag in that same transaction, and UpdateAcmReadyFlag runs only after
        ' commit.
        Retcn.Open()
        Dim Retcm = Retcn.CreateCommand
        Retcm.CommandType = CommandType.Text
        Dim RetTrans As SqlClient.SqlTransaction
        RetTrans = Retcn.BeginTransaction
        Retcm.Connection = Retcn
        Retcm.Transaction = RetTrans

        Try
            objCtrl1.SaveData(, RetTrans)
            objCtrl3.SaveData(, RetTrans)

            If strModFlag = "2" Then
                AccPassProcess(, , RetTrans)
            ElseIf strModFlag = "5" Then
            End If
            RetTrans.Commit()
            UpdateAcmReadyFlag()
            Return "Y"

        Catch ex As Exception
            ' On failure the visa control's SaveList1Data is called before the error message is
            ' shown.
            objCtrl3.SaveList1Data()
            ToolsFun.WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            Retcm.Dispose()
            Retcn.Close()
            Retcn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same steps as UpdateEditData; returns "Y" or "N" to BtnSave_Click.
    ''' </summary>
    Private Function UpdateAddData()
        '存入資料
        Dim Retcn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        Retcn.Open()
        Dim Retcm = Retcn.CreateCommand
        Retcm.CommandType = CommandType.Text
        Dim RetTrans As SqlClient.SqlTransaction
        RetTrans = Retcn.BeginTransaction
        Retcm.Connection = Retcn
        Retcm.Transaction = RetTrans
        Try
            objCtrl1.SaveData(, RetTrans)
            objCtrl3.SaveData(, RetTrans)

            If strModFlag = "2" Then
                AccPassProcess(, , RetTrans)
            ElseIf strModFlag = "5" Then
            End If
            RetTrans.Commit()
            UpdateAcmReadyFlag()
            Return "Y"
        Catch ex As Exception
            objCtrl3.SaveList1Data()
            ToolsFun.WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            Retcm.Dispose()
            Retcn.Close()
            Retcn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Quick lookup by word number. The query finds the newest month of a record whose top, source
    ''' or own word number plus "-acmNo1" starts with the typed text, sets the filters to that month
    ''' and unit, and pages to the record.
    ''' </summary>
    Protected Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        If TBSearchSql.Text <> "" Then
            Dim sqlTxt, strAcmNotInKindNumJoinTxt As String
            Dim dtSearch As DataTable
            strAcmNotInKindNumJoinTxt = ""
            If String.IsNullOrEmpty(strDefKidNumNot) = False Then
                ' The same kind exclusion as LoadGrid1Data, written as SQL, so the lookup can't
                ' find a record the grid would hide.
                strAcmNotInKindNumJoinTxt = " AND ISNULL(M.acmKidNum, '') NOT IN ('" & strDefKidNumNot.Replace(",", "','") & "')"
            End If
            sqlTxt = " SELECT  Top 1 " & vbCrLf & _
                "           IsNull(M1.acmMonth, M.acmMonth) AS acmMonth  " & vbCrLf & _
                "           , ISNULL(M1.acmWorkUnitNo,M.acmWorkUnitNo) AS acmWorkUnitNo , IsNull(IsNull(V1.acvBgtDepCode, V.acvBgtDepCode), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) As acmBgtUnitNo  " & vbCrLf & _
                "           , (Select Max(acmPassFlag) From actMain2 M2D Where M2D.acmYear=M.acmYear And M2D.acmNo=M.acmNo And M2D.acmNo1=IsNull(M1.acmNo1,0) ) As MaxPassFlag " & vbCrLf & _
                "           , (Select Min(acmPassFlag) From actMain2 M2D Where M2D.acmYear=M.acmYear And M2D.acmNo=M.acmNo And M2D.acmNo1=IsNull(M1.acmNo1,0) ) As MinPassFlag " & vbCrLf & _
                "       From (actMain M Join actVisa V On M.acmYear=V.acmYear And M.acmNo=V.acmNo)  " & vbCrLf & _
                "           Left Join (actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1 )" & vbCrLf & _
                "           On V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo  " & vbCrLf & _
                "       Where M.acmYear=" & intDefYear & vbCrLf & _
                "           And Left(IsNull(IsNull(acmTopWordNum, acmSourWordNum), M.acmWordNum)  + '-' + Convert(varchar, IsNull(M1.acmNo1,0)), Len('" & Replace(TBSearchSql.Text, "'", "''") & "'))=  '" & Replace(TBSearchSql.Text, "'", "''") & "'" & vbCrLf & _
                    strAcmNotInKindNumJoinTxt & vbCrLf & _
                "       Order By IsNull(M1.acmMonth, M.acmMonth) Desc "
            dtSearch = ToolsFun.MsDbFun.GetDbTable(sqlTxt, Nothing, Nothing, Nothing, -1)
            If dtSearch.Rows.Count = 0 Then
                ToolsFun.WebMsgFun.Show("找不到 " & TBSearchSql.Text & " 這筆資料。")
            Else
                ' Search conditions are cleared so a previous search can't hide the record.
                TBFindSql.Value = ""
                DDLSortMonth.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortMonth.Items, dtSearch.Rows(0).Item("acmMonth") & "", False)
                If strLoadSortDepFlag = "0" Then
                    DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortDep.Items, dtSearch.Rows(0).Item("acmWorkUnitNo") & "", False)
                Else
                    DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortDep.Items, dtSearch.Rows(0).Item("acmBgtUnitNo") & "", False)
                End If
                ' The default acmNo of -1 makes MoveToCurrentData match by word-number prefix.
                Call MoveToCurrentData(, 0, TBSearchSql.Text, TBFindSql.Value)
            End If
        End If

        ' The box is reset to its prompt text after every lookup, found or not.
        TBSearchSql.Text = "尋找動支編號"
    End Sub

    ''' <summary>
    ''' A new unit filter starts again on page 0 with no selection; PreRender then selects the first
    ''' row.
    ''' </summary>
    Protected Sub DDLSortDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortDep.SelectedIndexChanged
        Call ClearGrid1Index()
        Call BindGrid1Data(, , , , DDLSortMonth.SelectedValue, , DDLSortDep.SelectedValue, , , , 2)

    End Sub
    Protected Sub DDLSortMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortMonth.SelectedIndexChanged
        Call ClearGrid1Index()
        Call BindGrid1Data(, , , , DDLSortMonth.SelectedValue, , DDLSortDep.SelectedValue, , , , 2)

    End Sub

    ''' <summary>
    ''' Acts only in browse mode and only when this checkbox raised the postback (the __EVENTTARGET
    ''' field), so a changed tick sent along with another postback is not written.
    ''' </summary>
    Protected Sub CBAccPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAccPassFlag.CheckedChanged
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            If CBAccPassFlag.Enabled AndAlso Request.Form(postEventSourceID) = CBAccPassFlag.UniqueID Then
                AccPassProcess()
                Call UpdateAcmReadyFlag()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Writes the pass flag of the selected record with today's date and the login name, and may
    ''' recalculate the automatic budget. Without a transaction argument it opens and commits its
    ''' own; with one it rethrows errors so the caller's transaction fails.
    ''' </summary>
    Private Sub AccPassProcess(Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim parIsInnerTrans As Boolean
        Dim lb As System.Web.UI.WebControls.Label
        Dim strLBdgAcmCateGrpFlag As String
        Dim intAcmNo1 As Integer
        Dim AutoBidLeftToBudget As String
        parIsInnerTrans = DB.BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parCn)
        ' The connection is taken from the transaction, so callers only need to pass the
        ' transaction.
        parCn = parSqlTrans.Connection
        Try
            DB.BaseSql.DAT.BaseAct.UpdateAccPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAccPassFlag.Checked, "1", "0"), Date.Today.Date, strLoginUserName, -1, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(11).Text, objCtrl1.GetAcmNo2Val, Nothing, parCn, parSqlCm, parSqlTrans, Nothing)

            '自動顯示金,值歸到預算,檢查
            AutoBidLeftToBudget = Val(System.Configuration.ConfigurationSettings.AppSettings("AutoBidLeftToBudget") & "")
            '自-動顯示金,值歸到預算,檢查
            If AutoBidLeftToBudget = "1" Then
                intAcmNo1 = 0
                intAcmNo1 = Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(11).Text)
                lb = CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBdgAcmCateGrpFlag"), System.Web.UI.WebControls.Label)
                ' Val turns an empty label into "0"; when the label is missing the flag stays
                ' Nothing and the budget step is skipped.
                If lb IsNot Nothing Then strLBdgAcmCateGrpFlag = Val(lb.Text)
                Dim sortedlistOld As SortedList
                If strLBdgAcmCateGrpFlag = "0" Then
                    sortedlistOld = DB.ActFun.DAT.AutoBidAdjToBgt.GetOldAutoBidToBgtData(intDefYear, TBAcmWordNum.ToolTip, intAcmNo1, 0, Nothing, parCn, parSqlCm, parSqlTrans)
                    Call DB.ActFun.DAT.AutoBidAdjToBgt.DeletegbgtBudget(intDefYear, TBAcmWordNum.ToolTip, intAcmNo1, objCtrl1.GetAcmNo2Val, parCn, parSqlCm, parSqlTrans)
                    ' Old budget data is read before the delete and read again after the new data
                    ' is set, and both are passed to the overspend check.
                    Call DB.ActFun.DAT.AutoBidAdjToBgt.SetBidToBgtData(intDefYear, TBAcmWordNum.ToolTip, intAcmNo1, objCtrl1.GetAcmNo2Val, parCn, parSqlCm, parSqlTrans)

                    sortedlistOld = DB.ActFun.DAT.AutoBidAdjToBgt.GetOldAutoBidToBgtData(intDefYear, TBAcmWordNum.ToolTip, intAcmNo1, 0, sortedlistOld, parCn, parSqlCm, parSqlTrans)
                    Call DB.ActFun.DAT.AutoBidAdjToBgt.ChkOverBgtByBidToBgt(sortedlistOld, intDefYear, parCn, parSqlCm, parSqlTrans)
                End If
            End If

            ' Only a transaction opened here is committed, rolled back or disposed here; a
            ' caller's transaction is left to the caller.
            If parIsInnerTrans = True Then parSqlTrans.Commit()
        Catch ex As Exception
            If parIsInnerTrans = True Then
                parSqlTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
        Finally
            If parIsInnerTrans = True Then
                parSqlTrans.Dispose()
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
    End Sub

    Protected Sub CBSecrearyFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBSecrearyFlag.CheckedChanged

    End Sub

    Private Sub UpdateAcmReadyFlag()
        '更新狀態
    End Sub

End Class
