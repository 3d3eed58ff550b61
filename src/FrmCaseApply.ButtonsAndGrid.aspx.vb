Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports ToolsFun
Imports DB.SystemData.DAT
Imports DB.BaseSql.DAT
Imports DB.ActComFun.DAT
Imports DB.ActFun.DAT
Imports DB.Base.BIZ
Imports BL.ActFun.Biz
Imports BL.ActBudgetCheck.Biz
Imports System.Data.DataRowExtensions

Partial Class FrmCaseApply
    Inherits System.Web.UI.Page

#Region "輸入清單欄位初始化"
    ''' <summary>
    ''' Resets the entry fields to blank. Controls reached through FindControl are optional on the
    ''' page and are skipped when absent, while the fixed fields are always cleared. With
    ''' parReSetFlag True, the mark date becomes today and the employee name becomes the signed-in
    ''' user's name, which is what a new case starts with. Otherwise both are left empty, as after a
    ''' lookup that found nothing.
    ''' </summary>
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
        Dim txt As TextBox
        txt = FindControl("TBWordSubNum")
        If txt IsNot Nothing Then
            txt.Text = ""
        End If
        TBAcmWordNum.Text = ""
        TBAcmWordNum.ToolTip = ""
        TBAcmTopWordNum.Text = ""
        TBAcmTopWordNum.ToolTip = ""
        txt = FindControl("TBAcmPayName")
        If txt IsNot Nothing Then
            txt.Text = ""
        End If
        TBAcmMoney.Text = ""
        Dim ddl As DropDownList
        ddl = FindControl("DDLStaffName")
        If ddl IsNot Nothing Then
            ' The staff list is emptied rather than reselected; LoadDDLData fills it again when a
            ' case is added or edited.
            ddl.Items.Clear()
        End If
        If parReSetFlag Then
            ' Today is formatted as western yyyy/MM/dd first, then converted by WDateToCDate for
            ' display in the mark date field.
            TBAcmMarkDate.Text = WDateToCDate(Format(Date.Today.Date, "yyyy/MM/dd"))
            TBEmpName.Text = strDefUserName
        Else
            TBAcmMarkDate.Text = ""
            TBEmpName.Text = ""
        End If
        TBAcmMemo.Text = ""
        ' Setting SelectedIndex to 0 on an empty list throws ArgumentOutOfRangeException, so the
        ' first item is chosen only when there is one.
        If DDLWorkDep.Items.Count > 0 Then
            DDLWorkDep.SelectedIndex = 0
        End If
        CBAccPassFlag.Checked = False
        CBAccPassFlag.ToolTip = ""
        CBSecrearyFlag.Checked = False
        CBSecrearyFlag.ToolTip = ""

        Dim cb As CheckBox
        cb = FindControl("CBAllowanceFlag")
        If cb IsNot Nothing Then
            cb.Checked = False
        End If
        cb = FindControl("CBDocFlag")
        If cb IsNot Nothing Then
            cb.Checked = False
        End If
        cb = FindControl("CBSeparateFlag")
        If cb IsNot Nothing Then
            cb.Checked = False
        End If
        cb = FindControl("CBAddVisa")
        If cb IsNot Nothing Then
            cb.Checked = False
        End If
        txt = FindControl("TBAcmSubMemo")
        If txt IsNot Nothing Then
            txt.Text = ""
        End If
        cb = FindControl("CBEPayment")
        If cb IsNot Nothing Then
            cb.Checked = False
        End If
        cb = FindControl("CBAutoBid")
        If cb IsNot Nothing Then
            cb.Checked = False
        End If
        cb = FindControl("CBAutoTempPay")
        If cb IsNot Nothing Then
            cb.Checked = False
        End If
        cb = FindControl("CBSelfProdFlag")
        If cb IsNot Nothing Then
            cb.Checked = False
        End If
        ddl = FindControl("DDLAcmProdDepCode")
        If ddl IsNot Nothing Then
            ' -1 leaves the list with no selected item, without removing its items.
            ddl.SelectedIndex = -1
        End If
        ddl = FindControl("DDLAcmVisaKind")
        If ddl IsNot Nothing Then
            ddl.SelectedIndex = -1
        End If
        ddl = FindControl("DDLAcmProdMethod")
        If ddl IsNot Nothing Then
            ddl.SelectedIndex = -1
        End If
        txt = FindControl("TBAcpPayHour")
        If txt IsNot Nothing Then
            txt.Text = ""
        End If
        txt = FindControl("TBAcpReturnDate")
        If txt IsNot Nothing Then
            txt.Text = ""
        End If
        txt = FindControl("TBAcpPrePayDate")
        If txt IsNot Nothing Then
            txt.Text = ""
        End If
        ddl = FindControl("DDLRequireDep")
        If ddl IsNot Nothing Then
            ddl.SelectedIndex = -1
        End If
        txt = FindControl("TBRequireUserName")
        If txt IsNot Nothing Then
            txt.Text = ""
        End If
        txt = FindControl("TBAcmRequireDate")
        If txt IsNot Nothing Then
            txt.Text = ""
        End If
        txt = FindControl("TBAcmPassDate")
        If txt IsNot Nothing Then
            txt.Text = ""
        End If
        txt = FindControl("TBAcmPassMemo")
        If txt IsNot Nothing Then
            txt.Text = ""
        End If
    End Sub
#End Region

#Region "按[新增]鈕"
    ''' <summary>
    ''' The order of steps matters here. The status is set to "add" before LoadDDLData, so that
    ''' method applies its add-only defaults (the user's own department and staff entry). The new
    ''' case number is also worked out before any embedded control receives it.
    ''' </summary>
    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        Dim txt As TextBox
        ViewState("strWorkStatus") = "add"
        TxtClear(True)
        Call GetCurrentIndex()
        Call DisableGrid1LinkBtn()
        Call BtnAddStatus()

        ' The next case number for intDefYear is kept in the tooltip, not the text. The text stays
        ' empty from TxtClear, and every later Val(TBAcmWordNum.ToolTip) reads the number from
        ' here.
        TBAcmWordNum.ToolTip = MsDbFun.GetDbTableYearInc("actMain", "acmYear", intDefYear, "acmNo", 1, False, Nothing, Nothing)

        ' Mode 2 starts with all three approval boxes checked, mode 3 with only the secretary box,
        ' and mode 5 with only the unit box. Other modes start with none. Switching AutoPostBack
        ' off keeps a box that is already preset from posting back when it is clicked.
        If strModFlag = "2" Then
            CBAccPassFlag.Checked = True
            CBSecrearyFlag.Checked = True
            CBAcmUnitPassFlag.Checked = True
            CBAccPassFlag.AutoPostBack = False
        ElseIf strModFlag = "3" Then
            CBAccPassFlag.Checked = False
            CBSecrearyFlag.Checked = True
            CBSecrearyFlag.AutoPostBack = False
        ElseIf strModFlag = "5" Then
            CBAccPassFlag.Checked = False
            CBSecrearyFlag.Checked = False
            CBAcmUnitPassFlag.Checked = True
        Else
            CBAccPassFlag.Checked = False
            CBSecrearyFlag.Checked = False
            CBAcmUnitPassFlag.Checked = False
        End If

        ' Runs after the approval defaults and with the status already "add", so the department
        ' and staff lists come up preselected for the signed-in user.
        Call LoadDDLData()
        txt = FindControl("TBCateGrpFlag")
        If txt IsNot Nothing Then
            txt.Text = strCateGrpFlag
        End If

        ' The phone number is looked up from the staff entry just selected by LoadDDLData. In
        ' modes with no matching entry, SelectedValue may be empty.
        txt = FindControl("TBTel")
        If txt IsNot Nothing Then
            Dim ddl As DropDownList
            ddl = FindControl("DDLStaffName")
            If ddl IsNot Nothing Then
                txt.Text = GetWorkUserTel(ddl.SelectedValue)
            End If
        End If

        ' Each embedded control gets the new case number and starts its own add. objCtrl1 and
        ' objCtrl7 also start at pay number 1 of intDefYear, and objCtrl7 gets the temporary-pay
        ' code.
        If objCtrl1 IsNot Nothing Then
            With objCtrl1
                .SetDefAcmNo = TBAcmWordNum.ToolTip
                .SetDefPayYear = intDefYear
                .SetDefPayNo = "1"
                .AddData()
            End With
        End If
        If objCtrl2 IsNot Nothing Then
            With objCtrl2
                .SetDefAcmNo = TBAcmWordNum.ToolTip
                .AddData()
            End With
        End If
        If objCtrl3 IsNot Nothing Then
            With objCtrl3
                .SetDefAcmNo = TBAcmWordNum.ToolTip
                .AddData()
            End With
        End If
        If objCtrl4 IsNot Nothing Then
            With objCtrl4
                .intCtrlAcmYear = intDefYear
                ' Val of an empty tooltip is 0, so the sub-controls receive case number 0 when no
                ' number was produced.
                .intCtrlAcmNo = Val(TBAcmWordNum.ToolTip)
                .intCtrlAcmNo1 = 0
                .AddData()
            End With
        End If
        If objCtrl5 IsNot Nothing Then
            With objCtrl5
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Val(TBAcmWordNum.ToolTip)
                .intCtrlAcmNo1 = 0
                .intCtrlAcmNo2 = 0
                .AddData()
            End With
        End If

        If objCtrl7 IsNot Nothing Then
            With objCtrl7
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .strCtrlAtkCode = strAtkCodeForTmpPay
                .intCtrlAcpPayYear = intDefYear
                .intCtrlAcpPayNo = 1
                .intCtrlAcpPayNo1 = 0
                .AddData()
            End With
        End If
    End Sub
#End Region

#Region "按[修改]鈕"
    ''' <summary>
    ''' Edit needs a row selected on the current page. DataGrid1.Items holds only that page's rows,
    ''' so SelectedIndex is checked against 0 through Items.Count - 1.
    ''' </summary>
    Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        Call DisableGrid1LinkBtn()
        If DataGrid1.Items.Count > 0 Then
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                WebMsgFun.Show("請點選一筆資料。")
                Exit Sub
            End If
        Else
            WebMsgFun.Show("請點選一筆資料。")
            Exit Sub
        End If
        ' The status is set to "edit" before LoadDDLData, so the add-only defaults are skipped and
        ' the loaded case keeps its department and staff.
        ViewState("strWorkStatus") = "edit"
        Call BtnAddStatus()
        Call LoadDDLData()
        If objCtrl1 IsNot Nothing Then
            objCtrl1.EditData()
        End If
        If objCtrl2 IsNot Nothing Then
            objCtrl2.EditData()
        End If
        If objCtrl3 IsNot Nothing Then
            objCtrl3.EditData()
        End If
        If objCtrl4 IsNot Nothing Then
            objCtrl4.EditData()
        End If
        If objCtrl5 IsNot Nothing Then
            objCtrl5.EditData()
        End If
        If objCtrl7 IsNot Nothing Then
            objCtrl7.EditData()
        End If
    End Sub
#End Region

#Region "按[取消]鈕"
    ''' <summary>
    ''' Cancel rebinds the list with its default filters, returns the buttons to their saved state,
    ''' and then lets each embedded control drop its pending input.
    ''' </summary>
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        ViewState("strWorkStatus") = "cancel"
        Call DisableGrid1LinkBtn()
        Call BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
        Call BtnSaveStatus()

        If objCtrl1 IsNot Nothing Then
            objCtrl1.CancelData()
        End If
        If objCtrl2 IsNot Nothing Then
            objCtrl2.CancelData()
        End If
        If objCtrl3 IsNot Nothing Then
            objCtrl3.CancelData()
        End If
        If objCtrl4 IsNot Nothing Then
            objCtrl4.CancelData()
        End If
        If objCtrl5 IsNot Nothing Then
            objCtrl5.CancelData()
        End If
        If objCtrl7 IsNot Nothing Then
            objCtrl7.CancelData()
        End If
    End Sub
#End Region

#Region "按[儲存]鈕"
    ''' <summary>
    ''' CheckAllInputData returns "OK" when the input passes, or else the message shown to the user.
    ''' A save result of "N" keeps the page in its current add or edit status: the embedded controls
    ''' go back to their editing buttons and nothing is rebound.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim strChkData As String
        Dim intMonthNo, intSNo As Integer

        Call DisableGrid1LinkBtn()
        strChkData = CheckAllInputData()
        If strChkData = "OK" Then
            If ViewState("strWorkStatus") = "edit" Then
                If UpdateEditData() = "N" Then
                    If objCtrl1 IsNot Nothing Then
                        objCtrl1.BtnAddStatus()
                    End If
                    If objCtrl2 IsNot Nothing Then
                        objCtrl2.BtnAddStatus()
                    End If
                    If objCtrl3 IsNot Nothing Then
                        objCtrl3.BtnAddStatus()
                    End If
                    If objCtrl4 IsNot Nothing Then
                        objCtrl4.BtnAddStatus()
                    End If
                    If objCtrl5 IsNot Nothing Then
                        objCtrl5.BtnAddStatus()
                    End If
                    If objCtrl7 IsNot Nothing Then
                        objCtrl7.BtnAddStatus()
                    End If
                    Exit Sub
                Else
                    ' strLoadAddMe makes LoadGrid1Data add a clause on this word number, so the
                    ' case just saved is part of the list query.
                    strLoadAddMe = TBAcmWordNum.Text
                    objCtrl2.ClearVSOutlayDT(0)
                End If
            ElseIf ViewState("strWorkStatus") = "add" Then
                If UpdateAddData() = "N" Then
                    If objCtrl1 IsNot Nothing Then
                        objCtrl1.BtnAddStatus()
                    End If
                    If objCtrl2 IsNot Nothing Then
                        objCtrl2.BtnAddStatus()
                    End If
                    If objCtrl3 IsNot Nothing Then
                        objCtrl3.BtnAddStatus()
                    End If
                    If objCtrl4 IsNot Nothing Then
                        objCtrl4.BtnAddStatus()
                    End If
                    If objCtrl5 IsNot Nothing Then
                        objCtrl5.BtnAddStatus()
                    End If
                    If objCtrl7 IsNot Nothing Then
                        objCtrl7.BtnAddStatus()
                    End If
                    Exit Sub
                Else
                    '----------------為增加資料導向所設置變數
                    intAddAcmYear = intDefYear
                    intAddAcmNo = Val(TBAcmWordNum.ToolTip)

                    Call ClearGrid1Index()
                    strLoadAddMe = TBAcmWordNum.Text
                    ' The mark date is turned into account-period values for intDefYear and
                    ' intDefMonth.
                    Call GetAccountDate(TBAcmMarkDate.Text, intDefYear, intDefMonth, intMonthNo, intSNo, Nothing)

                    ' intMonthNo, as left by GetAccountDate, is used directly as an index into
                    ' DDLSortMonth. The list's item order must therefore match those month
                    ' numbers, or the selection lands on another month.
                    DDLSortMonth.SelectedIndex = intMonthNo
                    objCtrl2.ClearVSOutlayDT(0)
                End If
            End If
            ' "save" is set before the rebind, so DataGrid1_SelectedIndexChanged no longer pins
            ' the selection to the stored row.
            ViewState("strWorkStatus") = "save"
            Call BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
            Call BtnSaveStatus()
        Else
            WebMsgFun.Show(strChkData)
        End If
    End Sub
#End Region

#Region "按[刪除]鈕"
    ''' <summary>
    ''' With no rows on the current page, nothing is deleted and a message is shown instead.
    ''' </summary>
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        If DataGrid1.Items.Count > 0 Then
            ViewState("strWorkStatus") = "Delete"
            Call UpdateDeleteData()
            ' Deleting the only row on a page after the first would leave that page empty, so the
            ' list steps back one page. For example, on page 3 (index 2) with one row, the rebind
            ' shows page index 1.
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If
            Call BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
            ViewState("strWorkStatus") = ""
        Else
            WebMsgFun.Show("無資料可刪除")
            Exit Sub
        End If
    End Sub
#End Region

#Region "按[查詢]鈕動作"
    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        ' A non-empty advanced-search condition resets the department and month lists to their
        ' first item and picks the last pass-flag item, so only the search condition narrows the
        ' list.
        If TBFindSql.Value <> "" Then
            DDLSortDep.SelectedIndex = 0
            DDLSortMonth.SelectedIndex = 0
            DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1
        End If
        ViewState("strWorkStatus") = "search"
        Call ClearGrid1Index()
    End Sub
#End Region

#Region "個案分類下拉式清單變更選項時要做的動作"
    ''' <summary>
    ''' The hidden text box mirrors the selected category value so that it is posted with the form.
    ''' </summary>
    Private Sub CBCateGrpFlag_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBCateGrpFlag.SelectedIndexChanged
        TBCateGrpFlag.Text = CBCateGrpFlag.SelectedValue
    End Sub
#End Region

#Region "上方4個下拉式清單變更選項時要做的動作"
    ''' <summary>
    ''' Both sort lists reload the grid through the same LoadSortData path.
    ''' </summary>
    Protected Sub DDLSortDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortDep.SelectedIndexChanged
        LoadSortData()
    End Sub

    Protected Sub DDLSortMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortMonth.SelectedIndexChanged
        LoadSortData()
    End Sub
#End Region

#Region "輸入搜尋鍵字時，按下Enter鍵"
    ''' <summary>
    ''' Pressing Enter in the search box looks up a word number. When the lookup returns "OK", the
    ''' department, pass-flag and month lists are set to reach that case, and MoveToCurrentData then
    ''' pages to its row. Any other result is the message shown to the user.
    ''' </summary>
    Protected Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        If TBSearchSql.Text <> "" Then
            Dim strAcmWordNum As String = ""
            Dim strWorkUnitNo As String = ""
            Dim intAcmNo As Integer = 0
            Dim intAcmSMonth As Integer = 0
            Dim intAcmEMonth As Integer = 0
            Dim strResult As String
            strResult = ChkSearchAcmWordNumM(intDefYear, Trim(TBSearchSql.Text), strModFlag, strDefDepNo, strDefKidNum, strDefBgtKind, "M", strLoadSortDepFlag, strShowNotUnitPass, strAcmWordNum, intAcmNo, intAcmEMonth, intAcmSMonth, strWorkUnitNo)
            If strResult = "OK" Then
                TBFindSql.Value = ""
                ' FindIdx gives -1 when the case's work unit is not in the list, which leaves no
                ' department selected.
                DDLSortDep.SelectedIndex = FindIdx(DDLSortDep.Items, strWorkUnitNo, False)
                DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1
                DDLSortMonth.SelectedIndex = -1

                Call MoveToCurrentData(0, Trim(TBSearchSql.Text), TBFindSql.Value, Nothing, intAcmSMonth, intAcmEMonth)
            Else
                WebMsgFun.Show(strResult)
            End If
        End If
        ' The box is put back to its prompt text. Typing the same number again then still differs
        ' from the posted text, so TextChanged fires again.
        TBSearchSql.Text = "尋找動支編號"
    End Sub
#End Region

#Region "取回資料並呈現在畫面上"
    ''' <summary>
    ''' Only sets the data source and raises BindFlag; the grid is not bound here. The where and
    ''' order text always come from the hidden TBFindSql and TBOrderTxt fields. An end month of 0
    ''' (Nothing for an Integer) falls back to DDLSortMonth, and a budget unit of Nothing or ""
    ''' falls back to DDLSortDep, because VB compares a Nothing string as equal to "".
    ''' </summary>
    Private Sub BindGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSMonth As Integer = 0, Optional ByVal parEMonth As Integer = 0, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim dt As DataTable

        ' Mode 5 always filters the selected department as a budget unit. Other modes filter it as
        ' a work unit when strLoadSortDepFlag is 0, and as a budget unit otherwise.
        If strModFlag = "5" Then
            dt = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth = Nothing, DDLSortMonth.SelectedValue, parEMonth), Nothing, IIf(parBgtUnitNo <> Nothing, parBgtUnitNo, DDLSortDep.SelectedValue), parField, FrmSearch.FindWhere(TBFindSql.Value), TBOrderTxt.Value)
        Else
            If strLoadSortDepFlag = 0 Then
                dt = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth = Nothing, DDLSortMonth.SelectedValue, parEMonth), IIf(parBgtUnitNo <> Nothing, parBgtUnitNo, DDLSortDep.SelectedValue), Nothing, parField, FrmSearch.FindWhere(TBFindSql.Value), TBOrderTxt.Value)
            Else
                dt = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth = Nothing, DDLSortMonth.SelectedValue, parEMonth), Nothing, IIf(parBgtUnitNo <> Nothing, parBgtUnitNo, DDLSortDep.SelectedValue), parField, FrmSearch.FindWhere(TBFindSql.Value), TBOrderTxt.Value)
            End If
        End If
        DataGrid1.DataSource = dt
        BindFlag = True
    End Sub

    ''' <summary>
    ''' Builds extra SQL conditions from the page state, appends them to parWhereTxt, queries the
    ''' cases of intDefYear, and shows the row count. Every value placed inside quotes has each '
    ''' doubled to '' so it stays inside its SQL string literal.
    ''' </summary>
    Private Function LoadGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSMonth As Integer = 0, Optional ByVal parEMonth As Integer = 0, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim dt As DataTable
        Dim strAddWhere As String = ""

        ' A word number held in strAcmWordNum removes the month range and picks the last pass-flag
        ' item. In modes 2 and 3 it also drops the department filters, so the case is found
        ' wherever it sits; the exact match is added further down.
        If strAcmWordNum <> "" Then
            DDLSortMonth.SelectedIndex = -1
            DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1
            parSMonth = 0
            parEMonth = 0
            If strModFlag = "2" Or strModFlag = "3" Then
                DDLSortDep.SelectedIndex = -1
                parWorkUnitNo = Nothing
                parBgtUnitNo = Nothing
            End If
        End If

        ' intHisListFlag 9 limits the list to the signed-in user's own cases and 2 to the user's
        ' team. The employee number is used when it is not Nothing or ""; otherwise the user name
        ' is compared with acmWorkUserNo.
        If intHisListFlag = 9 Then
            If strDefUserNo <> Nothing Then
                strAddWhere += " And M.acmEmpNo='" & Replace(strDefUserNo, "'", "''") & "'"
            Else
                strAddWhere += " And M.acmWorkUserNo='" & Replace(strDefUserName, "'", "''") & "'"
            End If
        End If
        If intHisListFlag = 2 Then
            strAddWhere += " And M.acmTeaCode='" & Replace(strDefTeamNo, "'", "''") & "'"
        End If

        ' The pass-flag filter reads a different column per mode. Mode 3 uses the smallest
        ' acmProdAssFlag over the case's actMainProd rows, with missing values counted as '0'.
        ' Rows '1' and '0' give '0', so a case counts as '1' only when every product row is '1'.
        ' With no product rows, the outer IsNull also gives '0'.
        Select Case strModFlag
            Case "2"
                ' In modes 2 and 3, strShowNotUnitPass "0" hides cases that are not yet
                ' unit-approved.
                If strShowNotUnitPass = "0" Then
                    strAddWhere += " And IsNull(M.acmUnitPassFlag,'0')='1' "
                End If
                If DDLSortPassFlag.SelectedValue <> "" Then
                    strAddWhere = strAddWhere & " And IsNull(M.acmPassFlag,'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                End If
            Case "3"
                If strShowNotUnitPass = "0" Then
                    strAddWhere += " And IsNull(M.acmUnitPassFlag,'0')='1' "
                End If
                If DDLSortPassFlag.SelectedValue <> "" Then
                    strAddWhere = strAddWhere & " And IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo),'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                End If
            Case "5"
                If DDLSortPassFlag.SelectedValue <> "" Then
                    strAddWhere = strAddWhere & " And IsNull(M.acmUnitPassFlag,'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                End If
            Case Else
                If DDLSortPassFlag.SelectedValue <> "" Then
                    ' Modes other than 2, 3 and 5 pick the column by strSortPassStage: "2" the
                    ' accounting pass flag, "3" the product-row minimum, and anything else the
                    ' unit pass flag.
                    If strSortPassStage = "2" Then
                        strAddWhere = strAddWhere & " And IsNull(M.acmPassFlag,'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                    ElseIf strSortPassStage = "3" Then
                        strAddWhere = strAddWhere & " And IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo),'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                    Else
                        strAddWhere = strAddWhere & " And IsNull(M.acmUnitPassFlag,'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                    End If
                End If
        End Select
        If strLoadAddMe <> "" Then
            strAddWhere += " Or M.acmWordNum='" & Replace(strLoadAddMe, "'", "''") & "'" & vbCrLf
        End If
        ' A non-empty strDefBgtKind limits the list to that budget kind, with an empty kind
        ' counted as '0'.
        If strDefBgtKind <> "" Then
            strAddWhere = strAddWhere & " And IsNull(M.acmBgtKind,'0')='" & Replace(strDefBgtKind, "'", "''") & "'" & vbCrLf
        End If
        parWhereTxt += strAddWhere
        If strAcmWordNum <> "" Then
            parWhereTxt = parWhereTxt & " And M.acmWordNum='" & Replace(strAcmWordNum, "'", "''") & "'"
        End If
        dt = GetAllActMainDT(intDefYear, strDefKidNum, 0, parAcmNo, parAcmWordNum, "-1", parSMonth, parEMonth, Nothing, parWorkUnitNo, parBgtUnitNo, -1, 0, 0, -1, parField, parWhereTxt, parOrderTxt, "0", Nothing, Nothing, Nothing, "1")
        ' The count is shown with thousands separators, so 1234 rows display as "1,234".
        LBRecordCnt.Text = Format(dt.Rows.Count, "#,0")
        Return dt
    End Function

#End Region


#Region "DataGrid樣式"
    ''' <summary>
    ''' The pager row has a single cell; spanning it over 9 columns stretches it across the grid.
    ''' </summary>
    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 9)
        End If
    End Sub

    Protected Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        '校正電腦日期設定格式
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
            e.Item.Cells(3).Text = WDateToCDate(e.Item.Cells(3).Text)
        End If

    End Sub

    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        ' While a case is being added, edited or searched, clicking another row does not move the
        ' selection: it is put back to the row kept in ViewState("intRecNo").
        If ViewState("strWorkStatus") = "add" Or ViewState("strWorkStatus") = "edit" Or ViewState("strWorkStatus") = "search" Then
            DataGrid1.SelectedIndex = ViewState("intRecNo")
        End If
    End Sub
#End Region


End Class
