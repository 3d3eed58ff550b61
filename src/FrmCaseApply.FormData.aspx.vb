' Code-behind for the case application page that prepares its child controls, drop-down lists and
' button states, and finds a record to show. SetAllCtrlVariable copies page state into whichever
' child controls exist: the work status held in ViewState, the default year and month, and the
' number read from TBAcmWordNum's tooltip. LoadDDLData fills the department lists according to
' strModFlag and then calls LoadDDLStaffData, which fills the staff list from the department
' chosen for that mode. CheckBtnFun decides whether edit and delete are allowed for the selected
' DataGrid1 row and passes unsettled cases to CheckBtnFunV2. GetCurrentData and MoveToCurrentData
' load a record and hand the matching row to ShowGridSelectData.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun.WebMsgFun
Imports DB.sysMenu.DAT
Imports DB.sysMenu
Imports Sys.BusinessLayer.Info
Imports DB.Base.BIZ

Partial Class FrmCaseApply
    Inherits System.Web.UI.Page


   
    '-----Webcontrol-----

#Region "YearMonth下拉清單"

#End Region


  

#Region "SetAllCtrlVariable:設定所有控制項設定值"
    ''' <summary>
    ''' Each child control is set only when it is not Nothing, so the page can carry any subset of
    ''' them. Every control that exists gets the same work status, year and number, so they all act
    ''' on the same record.
    ''' </summary>
    Private Sub SetAllCtrlVariable()
        If Not objCtrl1 Is Nothing Then
            With objCtrl1
                .SetWorkStatus = CStr(ViewState("strWorkStatus"))
                .SetDefYear = intDefYear
                .SetDefMonth = intDefMonth
                ' Val turns the tooltip text into a number, and text that is not numeric gives 0,
                ' so the controls then get record number 0.
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)

            End With
        End If

        If Not objCtrl2 Is Nothing Then
            With objCtrl2
                .SetWorkStatus = CStr(ViewState("strWorkStatus"))
                .SetDefYear = intDefYear
                .SetDefMonth = intDefMonth
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
                .strCtrlAcmKidNum = strDefKidNum
                .strCtrlModFlag = strModFlag
                .strCtrlBgtDepNo = strDefDepNo
                ' Only a flag whose numeric value is exactly 1 turns the next-year display on;
                ' "0", an empty string or any other text leaves it off.
                .bolCtrlShowNextYearFlag = IIf(Val(strDefNextYearFlag) = 1, True, False)
            End With
        End If

        If Not objCtrl3 Is Nothing Then
            With objCtrl3
                .SetWorkStatus = CStr(ViewState("strWorkStatus"))
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
                .strCtrlModFlag = strModFlag
                .SetDefYear = intDefYear
            End With
        End If

        If Not objCtrl4 Is Nothing Then
            With objCtrl4
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Val(TBAcmWordNum.ToolTip)
                ' The sub-numbers start at 0, so these controls begin at the top-level entry of
                ' the record.
                .intCtrlAcmNo1 = 0
            End With
        End If

        If Not objCtrl5 Is Nothing Then
            With objCtrl5
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Val(TBAcmWordNum.ToolTip)
                .intCtrlAcmNo1 = 0
                .intCtrlAcmNo2 = 0
            End With
        End If

        If Not objCtrl7 Is Nothing Then
            With objCtrl7    '支出傳票(人事與其他費用)
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Val(TBAcmWordNum.ToolTip)
                .intCtrlAcmNo1 = 0
                ' The payment entry reuses the default year and starts at payment number 1,
                ' sub-number 0, together with the page's menu code and the code held in
                ' strAtkCodeForTmpPay.
                .intCtrlAcpPayYear = intDefYear
                .intCtrlAcpPayNo = 1
                .intCtrlAcpPayNo1 = 0
                .strCtrlMenuCode = strMenuID
                .strCtrlAtkCode = strAtkCodeForTmpPay
            End With
        End If
    End Sub

#End Region

#Region "核對Grid1.SelectedIndex是否超出範圍"
    ''' <summary>
    ''' Keeps the selected index inside the rows on the current page. For example, with 5 items an
    ''' index of 7 becomes 4, and an index of -1 becomes 0.
    ''' </summary>
    Private Sub CheckGrid1IndexValide()
        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0
        End If
    End Sub

#End Region

#Region "CheckBtnFun()－設定新增、修改、刪除、清除按鈕是否可執行"
    ''' <summary>
    ''' Enables or disables the edit and delete buttons for the selected row. The date-lock check
    ''' runs last so that its decision on BtnEdit and BtnDelete is not overwritten by the steps
    ''' before it.
    ''' </summary>
    Private Sub CheckBtnFun()
        '40註記為 "自動創現", 生成99第1筆"臨時借支-文初案件"  40註記已移到AddItem執行, 刪99第1筆"臨時借支-文初案件"就連著40註記一起刪
        '40註記為 "自動繳回", 執行產生40註記:"自動繳回,臨時借支-文初(付款)"的按鈕, 另在單獨一欄
        Dim strFlag40a As String
        Dim strFlag40b As String
        Dim CheckBoxTmp As CheckBox

        ' The two auto flags come from check boxes that may be absent from the page; in that case
        ' the flag stays unset and never equals "1".
        CheckBoxTmp = CType(FindControl("CBAutoBid"), CheckBox)
        If Not CheckBoxTmp Is Nothing Then
            strFlag40a = IIf(CheckBoxTmp.Checked, "1", "0")
        End If
        CheckBoxTmp = CType(FindControl("CBAutoTempPay"), CheckBox)
        If Not CheckBoxTmp Is Nothing Then
            strFlag40b = IIf(CheckBoxTmp.Checked, "1", "0")
        End If

        ' Edit and delete need at least one row. User-level checks then apply only when the level
        ' is empty or numerically above 2.
        If DataGrid1.Items.Count > 0 Then
            '判斷是否為承辦人身份，才給予新增修改刪除功能
            If strDefUserLevel = "" OrElse CDbl(strDefUserLevel) > 2 Then
                '先找到目前DG1中是哪一筆做為異動刪除的依據
                If DataGrid1.SelectedIndex >= 0 And DataGrid1.SelectedIndex < DataGrid1.Items.Count Then    '確認GRID中的資料指標有在範圍內
                    '凡有實支金額者,檢查是否不可續異動、刪除
                    If (Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(10).Text) > 0 Or Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(11).Text) > 0 _
                    Or Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(12).Text) > 0) _
                    And Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(15).Text) = 0 Then

                        '最後一層再判斷使用者權限層級進行按鈕權限之檢查
                        If (strFlag40a = "1" And Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(12).Text) = 0) Or strFlag40b = "1" Then
                            ' A row that already has an amount in cell 10, 11 or 12, and 0 in cell
                            ' 15, can still be changed in two cases. One is the auto-bid flag with
                            ' cell 12 at 0; the other is the auto temporary-pay flag. For example,
                            ' cell 12 = 500 with only CBAutoBid checked falls to the else branch.
                            CheckBtnFunV2()
                        Else
                            ' The row is locked: besides the buttons, both pass check boxes are
                            ' disabled so their state cannot be changed.
                            BtnDelete.Enabled = False
                            BtnEdit.Enabled = False
                            CBAccPassFlag.Enabled = False   '2017/01/17:核撥一旦刪除掉 實支日期 依舊不給修改
                            CBAcmUnitPassFlag.Enabled = False
                        End If
                    Else
                        ' Rows with no amount in cells 10 to 12, or with a nonzero cell 15, go
                        ' straight to the mode-based checks.
                        CheckBtnFunV2()
                    End If
                Else
                    ' A selection outside the grid's items leaves no row to act on, so edit and
                    ' delete are disabled.
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                End If
            Else
                ' A numeric user level of 2 or below skips every row check and enables add, edit
                ' and delete.
                BtnAdd.Enabled = True
                BtnEdit.Enabled = True
                BtnDelete.Enabled = True
            End If
        Else
            ' With an empty grid only add can stay available.
            BtnEdit.Enabled = False
            BtnDelete.Enabled = False
        End If

        '檢查日期是否被鎖定
        BaseBiz.CheckLockDate(strDefUserLevel, TBAcmMarkDate.Text, strLockDate, BtnEdit, BtnDelete)

    End Sub

    ''' <summary>
    ''' Decides the buttons from strModFlag and the pass check boxes already on the form. Mode "2"
    ''' is always editable, while the other modes lock once the check boxes that apply to them are
    ''' ticked.
    ''' </summary>
    Private Sub CheckBtnFunV2()

        Select Case strModFlag
            Case "2"  '請示憑證
                BtnEdit.Enabled = True
                BtnDelete.Enabled = True
            Case "3"  '人事與其他費用
                ' In mode "3" only the accounting pass flag locks the row; CBSecrearyFlag is
                ' enabled or disabled together with the buttons.
                If CBAccPassFlag.Checked = True Then  '已核撥，鎖住欄位
                    '避免承辦或主辦更動自己欄位
                    CBSecrearyFlag.Enabled = False
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                Else
                    CBSecrearyFlag.Enabled = True
                    BtnEdit.Enabled = True
                    BtnDelete.Enabled = True
                End If
            Case "5"  '待分攤
                ' Mode "5" also locks on the secretary flag and toggles CBAcmUnitPassFlag along
                ' with the buttons.
                If CBAccPassFlag.Checked = True Or CBSecrearyFlag.Checked = True Then         '已核撥，鎖住欄位
                    '避免承辦或主辦更動自己欄位
                    CBAcmUnitPassFlag.Enabled = False
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                Else
                    CBAcmUnitPassFlag.Enabled = True
                    BtnEdit.Enabled = True
                    BtnDelete.Enabled = True
                End If
            Case Else   '直接經費及業務費 預設"科目控制"欄位為唯讀
                ' Every other mode locks when any one of the three pass flags is ticked.
                If CBAccPassFlag.Checked = True Or CBSecrearyFlag.Checked = True Or CBAcmUnitPassFlag.Checked = True Then         '已核撥，鎖住欄位
                    '避免承辦或主辦更動自己欄位
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                Else
                    BtnEdit.Enabled = True
                    BtnDelete.Enabled = True
                End If
        End Select

    End Sub

#End Region


#Region "載入下拉清單資料"
    ''' <summary>
    ''' Fills the product, visa and method lists, then the department lists, then the staff list.
    ''' The staff list comes last because modes "2" and "3" take its department from objCtrl2.
    ''' </summary>
    Private Sub LoadDDLData()
        Dim objDDLList As DropDownList
        Dim DTTemp As DataTable
        Dim strStopDate As String
        ' The stop date derived from the default year and month is passed to every department
        ' query, so the lists follow the selected period.
        strStopDate = BaseBiz.GetBasicDataStopDate(intDefYear, intDefMonth)

        objDDLList = CType(FindControl("DDLAcmProdDepCode"), DropDownList)
        If Not objDDLList Is Nothing Then
            DTTemp = DB.BasicData.DAT.codBaseItems.GetBaseItemsDT("01")
            ToolsFun.WebDDListFun.SetItems(objDDLList, DTTemp, , , , )
        End If

        objDDLList = CType(FindControl("DDLAcmVisaKind"), DropDownList)
        If Not objDDLList Is Nothing Then
            DTTemp = DB.BasicData.DAT.codVisaKind.GetVisaKindDT()
            ToolsFun.WebDDListFun.SetItems(objDDLList, DTTemp, , , , )
        End If

        objDDLList = CType(FindControl("DDLAcmProdMethod"), DropDownList)
        If Not objDDLList Is Nothing Then
            DTTemp = DB.BasicData.DAT.codProdMethod.GetProdMethodDT()
            ToolsFun.WebDDListFun.SetItems(objDDLList, DTTemp, , , , )
        End If

        '6.所有請示憑證、人員時與其他明細費用新增、修改頁面「負責單位」欄，顯示之單位清單改為『全部單位』，並設定顯示『年度案號區分編號』欄所選之年度
        '，亦不可再送出後才顯示錯誤訊息
        If strModFlag = "2" OrElse strModFlag = "3" Then
            ' Modes "2" and "3" show all departments in both DDLRequireDep and DDLWorkDep. In add
            ' mode both preselect the user's own department.
            objDDLList = CType(FindControl("DDLRequireDep"), DropDownList)
            If Not objDDLList Is Nothing Then
                DTTemp = DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , strStopDate)
                ToolsFun.WebDDListFun.SetItems(objDDLList, DTTemp, , , , True)
                '預設承辦單位為登入者自己之單位
                If Me.ViewState("strWorkStatus") = "add" Then
                    ' FindIdx finds the list position of the user's department number, so the
                    ' preselection depends on that number being in the list.
                    objDDLList.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDLList.Items, strDefDepNo)
                End If
            End If

            objDDLList = CType(FindControl("DDLWorkDep"), DropDownList)
            If Not objDDLList Is Nothing Then
                DTTemp = DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , strStopDate)
                ToolsFun.WebDDListFun.SetItems(objDDLList, DTTemp, , , , True)
                '預設承辦單位為登入者自己之單位
                If Me.ViewState("strWorkStatus") = "add" Then
                    objDDLList.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDLList.Items, strDefDepNo)
                End If
            End If
        Else
            '不可改變DG1 SELECTED INDEX LEVEL的單位選項, TBVisaOrderTEXT和DDLRequireDep都要作用
            objDDLList = CType(FindControl("DDLRequireDep"), DropDownList)
            If Not objDDLList Is Nothing Then
                DTTemp = DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , strStopDate)
                ToolsFun.WebDDListFun.SetItems(objDDLList, DTTemp, , , , True)
                '預設承辦單位為登入者自己之單位
                If Me.ViewState("strWorkStatus") = "add" Then
                    objDDLList.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDLList.Items, strDefDepNo)
                End If
            End If

            '除了請示憑證、人員時與其他明細費用新增、修改頁面「負責單位」欄，顯示之單位清單改為『全部單位』，並設定顯示『年度案號區分編號』欄所選之年度
            '，亦不可再送出後才顯示錯誤訊息外，其他頁面「負責單位」欄，顯示之單位清單不一定為『全部單位』，需可加入限制，
            '此限制參數需於頁面最一開頭Page_Load時，從網址抓出GET出參數，再將值Mapping至strLoadWorkDepFlag處: 
            '不改變DG1 SELECTED INDEX LEVEL的單位選項, TBVisaOrderTEXT變動時DDLRequireDep才更新
            If strLoadWorkDepFlag = "0" Then
                ' When strLoadWorkDepFlag is "0", the department query gets the user's department
                ' number, so DDLWorkDep lists that department only.
                objDDLList = CType(FindControl("DDLWorkDep"), DropDownList)
                If Not objDDLList Is Nothing Then
                    '只顯示登入者自己單位
                    DTTemp = DB.BasicData.DAT.BasicDataDT.GetDepDT(, strDefDepNo, , strStopDate)
                    ToolsFun.WebDDListFun.SetItems(objDDLList, DTTemp, , , , True)
                    '預設承辦單位為登入者自己之單位
                    If Me.ViewState("strWorkStatus") = "add" Then
                        objDDLList.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDLList.Items, strDefDepNo)
                    End If
                End If
            Else
                ' Any other flag value lists every department.
                objDDLList = CType(FindControl("DDLWorkDep"), DropDownList)
                If Not objDDLList Is Nothing Then
                    '顯示全部單位
                    DTTemp = DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , strStopDate)
                    ToolsFun.WebDDListFun.SetItems(objDDLList, DTTemp, , , , True)
                    '預設承辦單位為登入者自己之單位
                    If Me.ViewState("strWorkStatus") = "add" Then
                        objDDLList.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDLList.Items, strDefDepNo)
                    End If
                End If
            End If

            If Me.ViewState("strWorkStatus") = "add" Then
                '預設承辦單位為登入者自己之單位
                DDLWorkDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLWorkDep.Items, strDefDepNo)
            End If
            ' DDLWorkDep is set to not post back, so changing it in these modes does not trigger a
            ' round trip.
            DDLWorkDep.AutoPostBack = False
        End If
        ' The staff list depends on the departments chosen above, so it is loaded last.
        LoadDDLStaffData()
    End Sub

    ''' <summary>
    ''' Fills DDLStaffName by mode. In add mode it preselects the current user and sets TBTel from
    ''' that user's record through GetWorkUserTel.
    ''' </summary>
    Private Sub LoadDDLStaffData()
        Dim objDDLStaff As DropDownList
        Dim objWebCtrl As WebControl
        Dim strWorkDepNo As String

        objDDLStaff = CType(FindControl("DDLStaffName"), DropDownList)
        If Not objDDLStaff Is Nothing Then
            Select Case strModFlag
                Case "2", "3"  '請示憑證、人員時與其他明細費用

                    ' Modes "2" and "3" read the department from objCtrl2 without a Nothing check,
                    ' so that control must exist in these modes.
                    strWorkDepNo = objCtrl2.GetBgtDep

                    With objDDLStaff
                        ToolsFun.WebDDListFun.SetItems(objDDLStaff, DB.BasicData.DAT.BasicData.GetStaffDataForDDL(1, strWorkDepNo), , , True, True)
                        If Me.ViewState("strWorkStatus") = "add" Then
                            .SelectedIndex = ToolsFun.WebDDListFun.FindIdx(.Items, strDefUserNo)
                            objWebCtrl = CType(FindControl("TBTel"), TextBox)
                            If Not objWebCtrl Is Nothing Then
                                CType(objWebCtrl, TextBox).Text = GetWorkUserTel(objDDLStaff.SelectedValue)   '2016/09/26 加入傳真
                            End If
                        End If
                    End With
                Case "5"  '待分攤
                    '只能顯示在案件上所登錄承辦單位之人員清單，不可變換，但可以再從人員清單上變更人員
                    With objDDLStaff
                        ' Mode "5" always lists staff of the user's department, so the department
                        ' cannot change but the person can.
                        ToolsFun.WebDDListFun.SetItems(objDDLStaff, DB.BasicData.DAT.BasicData.GetStaffDataForDDL(1, strDefDepNo), , , True, True)
                        If Me.ViewState("strWorkStatus") = "add" Then
                            .SelectedIndex = ToolsFun.WebDDListFun.FindIdx(.Items, strDefUserNo)
                            objWebCtrl = CType(FindControl("TBTel"), TextBox)
                            If Not objWebCtrl Is Nothing Then
                                CType(objWebCtrl, TextBox).Text = GetWorkUserTel(objDDLStaff.SelectedValue)   '2016/09/26 加入傳真
                            End If
                        End If
                    End With
                ' Other modes replace the list with one item for the current user. TBTel is filled
                ' in every work status here, not only in add.
                Case Else
                    Dim itm As ListItem

                    '其他功能選項－修改時，DDLStaffName 要顯示創建人員僅該人員姓名
                    itm = New ListItem
                    itm.Text = strDefUserNo & " " & strDefUserName
                    itm.Value = strDefUserNo
                    With objDDLStaff
                        .Items.Clear()
                        .Items.Add(itm)
                    End With

                    '其他功能選項－修改時，DDLStaffName 要顯示創建人員僅該人員姓名
                    objWebCtrl = CType(FindControl("TBTel"), TextBox)
                    If Not objWebCtrl Is Nothing Then
                        CType(objWebCtrl, TextBox).Text = GetWorkUserTel(objDDLStaff.SelectedValue)   '2016/09/26 加入傳真
                    End If
            End Select
        End If

    End Sub

#End Region

#Region "GetCurrentData：取所有資料"
    ''' <summary>
    ''' Fetches records for the default year and kind number, filtered by the given number or word
    ''' number. The first row fills the form; with no rows, TxtClear(False) empties it.
    ''' </summary>
    Private Sub GetCurrentData(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, _
                               Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim DT1 As New DataTable
        DT1 = DB.BaseSql.DAT.BaseAct.GetAllActMainDT(intDefYear, strDefKidNum, , parAcmNo, parAcmWordNum)
       
        With DT1
            If .Rows.Count > 0 Then
                ShowGridSelectData(.Rows(0))
            Else
                TxtClear(False)
            End If
        End With
        DT1.Dispose()
        DT1 = Nothing
    End Sub
#End Region

#Region "MoveToCurrentData：移至輸入資料"
    ''' <param name="parAcmNo">移至輸入的資料</param>
    ''' <param name="parAcmWordNum">移至輸入的資料類別:ActVisa 之 Txt</param>
    ''' <param name="parWhereTxt">移至輸入的資料類別:Where條件</param>
    ''' <param name="parSMonth">移至輸入的資料類別: Sort Month ，0則抓目前選擇月份</param>
    ''' <param name="parEMonth">移至輸入的資料類別: Sort Month ，0則抓目前選擇月份</param>
    Private Sub MoveToCurrentData(Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcmWordNum As String = Nothing, _
                                  Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, _
                                  Optional ByVal parSMonth As Integer = Nothing, Optional ByVal parEMonth As Integer = Nothing)
        Dim intCount As Integer
        Dim DT1 As New DataTable

        ' A start month of zero, which is also the default for an Integer left as Nothing, has no
        ' lower bound, and an end month of zero takes the month selected in DDLSortMonth, so the
        ' rows are those the list (BindGrid1Data) shows and the found row's position is its place there.
        If parEMonth = 0 Then
            parEMonth = DDLSortMonth.SelectedValue
        End If

        '查詢年度選用之資料排序清單
        If CDbl(strLoadSortDepFlag) = 0 Then
            ' strLoadSortDepFlag picks which parameter of LoadGrid1Data gets the DDLSortDep value:
            ' the fifth when the flag is 0, otherwise the sixth.
            DT1 = LoadGrid1Data(, , parSMonth, parEMonth, DDLSortDep.SelectedValue, , , parWhereTxt, TBOrderTxt.Value)
        Else
            DT1 = LoadGrid1Data(, , parSMonth, parEMonth, , DDLSortDep.SelectedValue, , parWhereTxt, TBOrderTxt.Value)
        End If

        With DT1
            If .Rows.Count > 0 Then
                For intCount = 0 To .Rows.Count - 1
                    ' A positive number is matched on both acmYear and acmNo. Otherwise a word
                    ' number is matched; an empty string counts the same as Nothing here.
                    If parAcmNo > 0 Then
                        If .Rows(intCount).Item("acmYear") = intDefYear And .Rows(intCount).Item("acmNo") = parAcmNo Then
                            DataGrid1.DataSource = DT1
                            ' The row's overall position is turned into a page and a position on
                            ' that page. For example, with PageSize 10, row 23 goes to page 2,
                            ' index 3.
                            DataGrid1.SelectedIndex = intCount Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = intCount \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            ' Binding the grid first and then showing the row keeps the grid
                            ' selection and the form on the same record. objCtrl2 then gets the
                            ' matching number.
                            ShowGridSelectData(.Rows(intCount))
                            If Not objCtrl2 Is Nothing Then
                                objCtrl2.SetDefAcmNo = .Rows(intCount)("acmNo")
                            End If
                            Exit For
                        End If
                    ElseIf Not parAcmWordNum = Nothing Then
                        ' The same paging and display steps as the number match are used for a
                        ' word-number match.
                        If .Rows(intCount).Item("acmWordNum") = parAcmWordNum Then
                            DataGrid1.DataSource = DT1
                            DataGrid1.SelectedIndex = intCount Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = intCount \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            ShowGridSelectData(.Rows(intCount))
                            If Not objCtrl2 Is Nothing Then
                                objCtrl2.SetDefAcmNo = .Rows(intCount)("acmNo")
                            End If
                            Exit For
                        End If
                    End If
                    ' The message shows only after the last row is checked without a match,
                    ' because a match leaves the loop before this point. With no number and no
                    ' word number given, nothing matches, so the message always shows.
                    If intCount = .Rows.Count - 1 Then
                        Show("無法移動到該筆資料。")
                    End If
                Next
            Else
                ' An empty result for the selected months and department gives the same message.
                Show("無法移動到該筆資料。")
            End If
        End With
        DT1.Dispose()
        DT1 = Nothing
    End Sub
#End Region

End Class
