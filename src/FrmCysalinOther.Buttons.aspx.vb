' Runs the add, edit, save, cancel, delete and search cycle of a page that shows cases in
' DataGrid1 and holds each case's details in the user controls objCtrl1 to objCtrl9.
' ViewState("strWorkStatus") stores the current mode ("add", "edit", "save", "cancel", "Delete",
' "search" or ""). DisableGrid1LinkBtn and GetCurrentIndex read this mode, so the handlers set it
' before calling them. strModFlag chooses which one of three approval checkboxes (accounting pass,
' first review, principal) the user may change. BtnAddStatus and BtnSaveStatus switch the page
' between editing and browsing, and BindGrid1Data reloads the grid using the sort dropdowns.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ComponentArt.Web.UI
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports AppCtrlGrpItem
Imports DB.ActComFun.DAT
Imports DB.DbSum.DAT
Imports MyDBTools
Imports DB.sysMenu.DAT
Imports BL.ActFun.Biz
Imports DB.ActFun.DAT
Imports BL.ActBudgetCheck.Biz
Imports Sys.BusinessLayer
Imports AppCtrls
Imports ToolsFun

Partial Public Class FrmCysalinOther
    Inherits System.Web.UI.Page

    '**********************************************************
    '作用:顯示主檔資料( Grid1_SelectedIndexChanged 事件呼叫)
    '參數:parRow(DataRow)
    '********************************************************** 
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        ' Copies the selected grid row into the approval checkboxes and into the optional
        ' checkboxes and dropdowns. Each flag column is read as text with an empty string
        ' appended, so a null column compares unequal to "1" and leaves its box unchecked. The
        ' optional controls are looked up with FindControl and skipped when the page does not
        ' contain them.
        Dim objChk As CheckBox
        Dim objDDL As DropDownList
        Dim objItem As ListItem
        CBAccPassFlag.Checked = IIf((parRow("acmPassFlag") & "") = "1", True, False)
        ' When the accounting pass flag is "1", the tooltip shows who passed the case and when, as
        ' the user and the date joined by a full-width bar "｜".
        If (parRow("acmPassFlag") & "") = "1" Then
            CBAccPassFlag.Checked = True
            CBAccPassFlag.ToolTip = parRow("acmPassUser") & "｜" & parRow("acmPassDate") & ""
        Else
            CBAccPassFlag.Checked = False
            CBAccPassFlag.ToolTip = ""
        End If
        ' The first review (秘書室確認) is stored on the case's procurement row, not in acmProdKind (the separate-payment flag).
        CBSecrearyFlag.Checked = IIf((MsDbFun.Scalar(Nothing, "Select acmProdAssFlag From actMainProd Where acmYear=@p0 And acmNo=@p1 And acmNo1=0", parRow("acmYear"), parRow("acmNo")) & "") = "1", True, False)
        ' The principal approval box follows the same pattern as the accounting box, using its own
        ' user and date columns for the tooltip.
        If (parRow("acmUnitPassFlag") & "") = "1" Then
            CBAcmUnitPassFlag.Checked = True
            CBAcmUnitPassFlag.ToolTip = parRow("acmUnitPassUser") & "｜" & parRow("acmUnitPassDate") & ""
        Else
            CBAcmUnitPassFlag.Checked = False
            CBAcmUnitPassFlag.ToolTip = ""
        End If
        ' Each optional checkbox reads a column whose name differs from its own: allowance from
        ' acmProdVisaKind, document from acmProdLevelKind, separate payment from acmProdKind, and
        ' auto pre-pay from acmAutoPrePayFlag.
        objChk = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Checked = IIf((parRow("acmProdVisaKind") & "") = "1", True, False)
        End If
        objChk = CType(Me.FindControl("CBDocFlag"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Checked = IIf((parRow("acmProdLevelKind") & "") = "1", True, False)
        End If
        objChk = CType(Me.FindControl("CBSeparateFlag"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Checked = IIf((parRow("acmProdKind") & "") = "1", True, False)
        End If
        objChk = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Checked = IIf((parRow("acmAutoPrePayFlag") & "") = "1", True, False)
        End If
        ' The dropdowns are not filled with full lists here; each gets one item built from the
        ' row, so browsing shows the saved choice without loading lookup data, and LoadDDLData
        ' runs only when Add or Edit starts.
        objDDL = CType(Me.FindControl("DDLAcmProdDepCode"), DropDownList)
        If Not objDDL Is Nothing Then
            objItem = New ListItem
            objItem.Text = parRow("baiName") & ""
            ' The value joins two codes with a colon, so a kind code "2" and a department "15"
            ' give "2:15", while the tooltip holds only "15".
            objItem.Value = parRow("acmBaseItemsKindCode") & ":" & parRow("acmProdDepCode") & ""
            objDDL.Items.Clear()
            objDDL.Items.Add(objItem)
            objDDL.ToolTip = parRow("acmProdDepCode") & ""
        End If

        objDDL = CType(Me.FindControl("DDLAcmVisaKind"), DropDownList)  '//簽證種類
        If Not objDDL Is Nothing Then
            objItem = New ListItem
            objItem.Value = parRow("acmVisaKindCode") & ""
            objItem.Text = parRow("vskName") & ""
            With objDDL
                .Items.Clear()
                .Items.Add(objItem)
            End With
            objDDL.ToolTip = parRow("acmVisaKindCode") & ""
        End If

        objDDL = CType(Me.FindControl("DDLAcmProdMethod"), DropDownList)
        If Not objDDL Is Nothing Then
            objItem = New ListItem
            objItem.Value = parRow("acmProdMethodCode") & ""
            objItem.Text = parRow("pcmName") & ""
            With objDDL
                .Items.Clear()
                .Items.Add(objItem)
            End With
            objDDL.ToolTip = parRow("acmProdMethodCode") & ""
        End If
    End Sub

    '**********************************************************
    '作用:新增/修改 狀態下按鈕狀態
    '**********************************************************
    Private Sub BtnAddStatus()
        ' Puts the page into editing mode, where only Save and Cancel stay usable. The approval
        ' checkboxes lose AutoPostBack, so ticking one during an edit waits for Save instead of
        ' posting back at once.
        Dim objChk As CheckBox
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint1.Disabled = True
        CBAccPassFlag.AutoPostBack = False
        CBSecrearyFlag.AutoPostBack = False
        CBAcmUnitPassFlag.AutoPostBack = False
        ' strModFlag decides which single approval box the user may change: "2" the accounting
        ' pass, "3" the first review, "5" the principal approval; any other value locks all three.
        If strModFlag = "2" Then   '//會計案
            CBAccPassFlag.Enabled = True
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False
            ' With strAutoPassByModify set to "1", entering add or edit in accounting mode
            ' pre-ticks the accounting pass box.
            If strAutoPassByModify = "1" Then
                CBAccPassFlag.Checked = True
            End If
        ElseIf strModFlag = "3" Then  '//初核案
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = True
            CBAcmUnitPassFlag.Enabled = False
        ElseIf strModFlag = "5" Then  '//校長核定
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = True
        Else
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False
        End If

        ' Each detail checkbox is enabled only if the page contains it; CBAddVisa and CBEPayment
        ' are handled here and in TxtClear, but ShowGridSelectData never sets them from a row.
        objChk = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Enabled = True
        End If

        objChk = CType(Me.FindControl("CBDocFlag"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Enabled = True
        End If

        objChk = CType(Me.FindControl("CBSeparateFlag"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Enabled = True
        End If

        objChk = CType(Me.FindControl("CBAddVisa"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Enabled = True
        End If

        objChk = CType(Me.FindControl("CBEPayment"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Enabled = True
        End If

        objChk = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If Not objChk Is Nothing Then
            ' A non-empty default pre-pay flag locks the auto temporary payment box, so the
            ' default that BtnAdd_Click applies can't be changed by the user.
            If strDefAcvPrePayFlag <> "" Then
                objChk.Enabled = False
            Else
                objChk.Enabled = True
            End If
        End If

        ' The sort filters and the search box are frozen so the grid can't be filtered again while
        ' a record is open; BtnSaveStatus turns them back on.
        DDLSortMonth.Enabled = False
        DDLSortDep.Enabled = False
        DDLSortAccPassFlag.Enabled = False
        TBSearchSql.Enabled = False
        DisableGrid1Caption(False, 2)
        ' GetCurrentIndex reads strWorkStatus, so callers set that ViewState entry before calling
        ' this method.
        GetCurrentIndex()
    End Sub

    '**********************************************************
    '作用:儲存後按鈕狀態
    '**********************************************************
    Private Sub BtnSaveStatus()
        Dim objChk As CheckBox
        ' Returns the page to browsing, reversing BtnAddStatus: the detail checkboxes are locked
        ' and the filters and search box are enabled again.
        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint1.Disabled = False
        ' AutoPostBack is turned back on only for the approval box that the current mode may
        ' change, so ticking that box while browsing posts back at once; the other two boxes are
        ' not touched here.
        If strModFlag = "2" Then   '//會計案
            CBAccPassFlag.Enabled = True
            CBSecrearyFlag.Enabled = False
            CBAccPassFlag.AutoPostBack = True
            CBAcmUnitPassFlag.Enabled = False
        ElseIf strModFlag = "3" Then    '//初核案
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = True
            CBSecrearyFlag.AutoPostBack = True
            CBAcmUnitPassFlag.Enabled = False
        ElseIf strModFlag = "5" Then    '//校長核定
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = True
            CBAcmUnitPassFlag.AutoPostBack = True
        Else
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False
        End If

        objChk = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Enabled = False
        End If

        objChk = CType(Me.FindControl("CBDocFlag"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Enabled = False
        End If

        objChk = CType(Me.FindControl("CBSeparateFlag"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Enabled = False
        End If

        objChk = CType(Me.FindControl("CBAddVisa"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Enabled = False
        End If

        objChk = CType(Me.FindControl("CBEPayment"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Enabled = False
        End If

        objChk = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Enabled = False
        End If

        DDLSortMonth.Enabled = True
        DDLSortDep.Enabled = True
        DDLSortAccPassFlag.Enabled = True
        TBSearchSql.Enabled = True
    End Sub

    '**********************************************************
    '作用:清空欄位
    '********************************************************** 
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
        Dim objChk As CheckBox
        Dim objCtrl As TextBox
        ' Resets every approval and detail checkbox and clears their tooltips, so no earlier
        ' approver shows on a new record, then empties the pass date and memo boxes if they are
        ' present.
        CBAccPassFlag.Checked = False
        CBAccPassFlag.ToolTip = ""
        CBSecrearyFlag.Checked = False
        CBSecrearyFlag.ToolTip = ""
        CBAcmUnitPassFlag.Checked = False
        CBAcmUnitPassFlag.ToolTip = ""

        objChk = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Checked = False
        End If

        objChk = CType(Me.FindControl("CBDocFlag"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Checked = False
        End If

        objChk = CType(Me.FindControl("CBSeparateFlag"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Checked = False
        End If

        objChk = CType(Me.FindControl("CBAddVisa"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Checked = False
        End If

        objChk = CType(Me.FindControl("CBEPayment"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Checked = False
        End If

        objChk = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If Not objChk Is Nothing Then
            objChk.Checked = False
        End If

        objCtrl = CType(Me.FindControl("TBAcmPassDate"), TextBox)
        If Not objCtrl Is Nothing Then
            objCtrl.Text = ""
        End If
        objCtrl = CType(Me.FindControl("TBAcmPassMemo"), TextBox)
        If Not objCtrl Is Nothing Then
            objCtrl.Text = ""
        End If
    End Sub

    '**********************************************************
    '作用:主檔--新增 
    '功能說明:
    '  1. status 狀態改變顯示
    '  2. 清空欄位
    '  3. WorkStatus =  "add"
    '  4. 重新設定該年度,最新的一筆工作流水號,必須使用 strWorkStatus 判斷
    '  5. 初始化各控制項狀態
    '  6. 按鈕狀態改顯示
    '  7. 綁定G1,ListControl(學年度,期別,經辦部門...等等)
    '  8. 顯示訊息清空
    '********************************************************** 
    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        ' The status must be set first, because GetCurrentIndex and DisableGrid1LinkBtn both read
        ' strWorkStatus, and with "add" the grid's row links are disabled.
        Me.ViewState("strWorkStatus") = "add"   '//狀態改為add新增中
        TxtClear(True)
        GetCurrentIndex()  '//重新設定該年度,最新的一筆工作流水號,必須使用 strWorkStatus 判斷
        DisableGrid1LinkBtn()
        BtnAddStatus()
        ' After BtnAddStatus has set which boxes are enabled, defaults for a new record are
        ' applied per mode: "2" pre-ticks the accounting pass and principal boxes, "3" pre-ticks
        ' first review and principal, "5" pre-ticks only principal, and any other mode clears
        ' first review and principal.
        If strModFlag = "2" Then
            CBAccPassFlag.Checked = True
            CBAcmUnitPassFlag.Checked = True
            CBAcmUnitPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
        ElseIf strModFlag = "3" Then
            CBAccPassFlag.Checked = False
            CBSecrearyFlag.Checked = True
            CBAcmUnitPassFlag.Checked = True
            CBAcmUnitPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = True
            CBAccPassFlag.Enabled = False
        ElseIf strModFlag = "5" Then
            CBAccPassFlag.Checked = False
            CBSecrearyFlag.Checked = False
            CBAcmUnitPassFlag.Checked = True
            CBAcmUnitPassFlag.Enabled = True
            CBSecrearyFlag.Enabled = False
            CBAccPassFlag.Enabled = False
        Else
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Checked = False       '//初核
            CBAcmUnitPassFlag.Checked = False    '//校長
        End If

        Dim objCtrl As CheckBox
        objCtrl = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If Not objCtrl Is Nothing Then
            ' A default pre-pay flag of "1" pre-ticks the auto temporary payment box; BtnAddStatus
            ' has already disabled that box because the flag is not empty, so the tick stays.
            If (strDefAcvPrePayFlag & "") = "1" Then
                objCtrl.Checked = True
            End If
        End If

        LoadDDLData()
        SetAllCtrlVariable(CStr(Me.ViewState("strWorkStatus")), 1)  '//設定其他事項各控制項變數,  flag:(0:修改,1:新增,-1:查詢)  
        LBDataMsg.Text = ""
    End Sub

    '********************************************************** 
    '作用:主檔--修改
    '********************************************************** 
    Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        ' Editing needs a selected row within the current page; SelectedIndex is -1 when nothing
        ' is picked, and an index past the last item is also rejected.
        If DataGrid1.Items.Count > 0 Then
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                WebMsgFun.Show("請點選一筆資料。")
                Exit Sub
            End If
            '檢查主檔是否有經費單位權限 ---ACMNUMBER BETWEEN '999'
            If strchkPowerFlag = "1" Then
                ' When the power check is on, a count above zero from CheckActNotPowerCnt means
                ' the user lacks rights over the case and the edit stops; a power number of 0 is
                ' sent as 1.
                Dim AccCnt1 As Integer = BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(intDefYear, objCtrl1.GetAcmWordNum, 0, intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo), "Default") '檢查使用者權限範圍 
                If AccCnt1 > 0 Then  '經費案無修改及刪除權限
                    WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                    Exit Sub
                End If
            End If

            ' For a case that has already been sent, ChkAccSatatus must return exactly "OK"; any
            ' other string is shown as the message and the edit is refused.
            If strSentFlag = "1" Then '已發送者，須檢查主辦會計是否已審核
                Dim acmAccStatus As String = ChkAccSatatus()
                If acmAccStatus <> "OK" Then
                    WebMsgFun.Show(acmAccStatus)
                    Exit Sub
                End If
            End If

            Me.ViewState("strWorkStatus") = "edit"  '//狀態改為edit修改中
            ' After the status is "edit", so the row links are disabled while editing, as in BtnAdd_Click.
            DisableGrid1LinkBtn()
            BtnAddStatus()                      '//按鈕狀態新增修改中
            LoadDDLData()                       '//綁定G1,ListControl(學年度,期別,經辦部門...等等)
            SetAllCtrlVariable(CStr(Me.ViewState("strWorkStatus")), 1)    '//設定其他事項所有控制項變數,  flag:(0:修改,1:新增,-1:查詢)   
        Else
            WebMsgFun.Show("請點選一筆資料。")
        End If
    End Sub

    '********************************************************** 
    '作用:主檔--取消 
    '功能說明:
    '  1.  Me.ViewState("strWorkStatus") 設為 "cancel"
    '  2.  清除 Grid1LinkBtn
    '  3.  載入資料 BindGrid1Data
    '  4.  清除所有其他事項--主檔及明細檔
    '********************************************************** 
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        ' Setting "cancel" before DisableGrid1LinkBtn turns the row links back on, because only
        ' add, edit and search disable them.
        Me.ViewState("strWorkStatus") = "cancel"
        DisableGrid1LinkBtn()
        BindGrid1Data() '載入資料
        BtnSaveStatus() '狀態改變顯示
        ' objCtrl1 and objCtrl2 are cleared directly, while objCtrl3 to objCtrl9 are cleared only
        ' when they are set.
        objCtrl1.CancelData()    '//UCOtherMain主檔清除
        objCtrl2.CancelData()    '//UCOtherVisa簽核事項檔
        If Not objCtrl3 Is Nothing Then
            objCtrl3.CancelData()
        End If
        If Not objCtrl4 Is Nothing Then
            objCtrl4.CancelData()   '//申請檔
        End If
        If Not objCtrl5 Is Nothing Then
            objCtrl5.CancelData()   '//差旅費
        End If
        If Not objCtrl6 Is Nothing Then
            objCtrl6.CancelData()   '//受款人
        End If
        If Not objCtrl7 Is Nothing Then
            objCtrl7.CancelData()   '//附件
        End If
        If Not objCtrl8 Is Nothing Then
            objCtrl8.CancelData()   '//Email
        End If
        If Not objCtrl9 Is Nothing Then
            objCtrl9.CancelData()   '//附件項目
        End If
    End Sub

    '****************************************************
    '使用於儲存主檔及明細資料
    '****************************************************
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        ' This runs while "add" or "edit" is still the status, so the row links stay disabled
        ' during validation, and a failed check leaves the page in edit mode.
        DisableGrid1LinkBtn()
        Dim ErrMsg As String
        ' CheckAllInputData returns "OK" on success; otherwise it returns the error text, which is
        ' shown to the user.
        ErrMsg = CheckAllInputData()
        If ErrMsg = "OK" Then
            If Me.ViewState("strWorkStatus") = "edit" Then
                ' When the update returns "N", each child control that is present is put back into
                ' its own editing button state, and the method exits without changing
                ' strWorkStatus, so the user stays in edit mode.
                If UpdateEditData() = "N" Then   '// 存取其他事項主檔及明細檔的更新資料不成功(已刪改), 無需再做任何修改，直接離開。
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

                    If Not objCtrl5 Is Nothing Then
                        objCtrl5.BtnAddStatus()
                    End If

                    If Not objCtrl6 Is Nothing Then
                        objCtrl6.BtnAddStatus()
                    End If

                    If Not objCtrl7 Is Nothing Then
                        objCtrl7.BtnAddStatus()
                    End If

                    If Not objCtrl8 Is Nothing Then
                        objCtrl8.BtnAddStatus()
                    End If

                    If Not objCtrl9 Is Nothing Then
                        objCtrl9.BtnAddStatus()
                    End If
                    Exit Sub
                End If
                ' The case number is kept in strLoadAddMe after both an edit and an add.
                strLoadAddMe = objCtrl1.GetAcmWordNum
            ElseIf Me.ViewState("strWorkStatus") = "add" Then
                If UpdateAddData() = "N" Then   '// 存取其他事項主檔及明細檔的新增資料不成功(已新增過), 無需再做任何修改，直接離開。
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

                    If Not objCtrl5 Is Nothing Then
                        objCtrl5.BtnAddStatus()
                    End If

                    If Not objCtrl6 Is Nothing Then
                        objCtrl6.BtnAddStatus()
                    End If

                    If Not objCtrl7 Is Nothing Then
                        objCtrl7.BtnAddStatus()
                    End If

                    If Not objCtrl8 Is Nothing Then
                        objCtrl8.BtnAddStatus()
                    End If

                    If Not objCtrl9 Is Nothing Then
                        objCtrl9.BtnAddStatus()
                    End If
                    Exit Sub
                End If
                strLoadAddMe = objCtrl1.GetAcmWordNum    '將最後新增完成之案件號記錄在strLoadAddMe
                ' The year and number of the new case are stored together with its case number,
                ' and ClearGrid1Index runs before the grid is reloaded.
                intAddAcmYear = intDefYear            'yyyy
                intAddAcmNo = objCtrl1.GetAcmNo      '000012
                ClearGrid1Index()
            End If
            ' "save" is not add, edit or search, so later link updates enable the rows again;
            ' BindGrid1Data only assigns the data source and sets BindFlag.
            Me.ViewState("strWorkStatus") = "save"
            BindGrid1Data()
            BtnSaveStatus()
        Else
            WebMsgFun.Show(ErrMsg)
        End If
    End Sub

    '**********************************************************
    ' 作用:主檔--刪除
    '**********************************************************
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        ' Delete applies the same power check and sent-case check as BtnEdit_Click before the row
        ' is removed.
        If DataGrid1.Items.Count > 0 Then
            '檢查主檔是否有經費單位權限 ---ACMNUMBER BETWEEN '999'
            If strchkPowerFlag = "1" Then
                Dim AccCnt1 As Integer = BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(intDefYear, objCtrl1.GetAcmWordNum, 0, intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo), "Default") '檢查使用者權限範圍
                If AccCnt1 > 0 Then  '經費案無修改及刪除權限
                    WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                    Exit Sub
                End If
            End If

            If strSentFlag = "1" Then '已發送者，須檢查主辦會計是否已審核
                Dim acmAccStatus As String = ChkAccSatatus()
                If acmAccStatus <> "OK" Then
                    WebMsgFun.Show(acmAccStatus)
                    Exit Sub
                End If
            End If

            Me.ViewState("strWorkStatus") = "Delete"   '//狀態改為Delete刪除中
            UpdateDeleteData()              '//主檔刪除   
            ' If the deleted row was the only one on a page after the first, the page index steps
            ' back, for example from index 3 to 2, so the reload doesn't land on an empty page.
            If (DataGrid1.CurrentPageIndex <> 0) And (DataGrid1.Items.Count = 1) Then
                DataGrid1.CurrentPageIndex = DataGrid1.CurrentPageIndex - 1
            End If
            BindGrid1Data()
            ' The status is cleared after the reload, so the next call to DisableGrid1LinkBtn
            ' enables the row links.
            Me.ViewState("strWorkStatus") = ""
        Else
            WebMsgFun.Show("無資料可刪除")
        End If
    End Sub


    '**********************************************************
    '作用:主檔--查詢 功能說明:  1. Me.ViewState("strWorkStatus") = "search"
    '********************************************************** 
    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        ' The department and month filters go back to their first entries and the pass-flag filter
        ' to its last entry; nothing is reloaded here.
        DDLSortDep.SelectedIndex = 0    '//預設:全部
        DDLSortMonth.SelectedIndex = 0  '//預設:全學期
        ' Count - 1 selects the last entry, so with 3 items the index becomes 2.
        DDLSortAccPassFlag.SelectedIndex = DDLSortAccPassFlag.Items.Count - 1
        ' With "search" set, the next call to DisableGrid1LinkBtn disables the row links.
        Me.ViewState("strWorkStatus") = "search"  '//狀態改為search查詢狀態
        ClearGrid1Index()
    End Sub

    '***************************************************************
    '名稱:DisableGrid1LinkBtn  新增/修改/查詢 Grid1啟動狀態
    '功能說明:設定所有Grid1各筆超連結是否啟動
    '***************************************************************
    Private Sub DisableGrid1LinkBtn()
        ' Each row's first cell must hold a LinkButton as its first control, otherwise CType
        ' throws; the links are enabled in every status except add, edit and search.
        Dim index As Integer
        With DataGrid1
            For index = 0 To .Items.Count - 1   '//共幾筆
                If (Me.ViewState("strWorkStatus") <> "add") AndAlso (Me.ViewState("strWorkStatus") <> "edit") AndAlso (Me.ViewState("strWorkStatus") <> "search") Then
                    CType(.Items(index).Cells(0).Controls(0), LinkButton).Enabled = True
                Else    '//編輯狀態則 反白停用
                    CType(.Items(index).Cells(0).Controls(0), LinkButton).Enabled = False
                End If
            Next
        End With
    End Sub

    Private Sub BindGrid1Data(Optional ByVal parAcmNo As Integer = -1, _
                              Optional ByVal parAcmWordNum As String = Nothing, _
                              Optional ByVal parSMonth As Integer = 0, _
                              Optional ByVal parEMonth As Integer = 0, _
                              Optional ByVal parWorkUnitNo As String = Nothing, _
                              Optional ByVal parBgtUnitNo As String = Nothing, _
                              Optional ByVal parField As String = Nothing, _
                              Optional ByVal parWhereTxt As String = Nothing, _
                              Optional ByVal parOrderTxt As String = Nothing)

        ' SubWhereTxt stays empty, so parWhereTxt passes through unchanged.
        Dim SubWhereTxt As String
        SubWhereTxt = ""
        parWhereTxt = parWhereTxt & SubWhereTxt

        Dim DT As DataTable
        Dim workunitno As String = ""
        Dim bgtunitno As String = ""
        ' The department filter goes into one of two parameters. Principal mode always filters by
        ' budget unit; in other modes strLoadSortDepFlag, converted to a number, picks work unit
        ' when it is 0 and budget unit for any other value. The parameter not chosen stays "", and
        ' CDbl throws if the flag is not numeric.
        If strModFlag = "5" Then '//校長
            bgtunitno = DDLSortDep.SelectedValue
        Else
            If CDbl(strLoadSortDepFlag) = 0 Then
                workunitno = DDLSortDep.SelectedValue
            Else
                bgtunitno = DDLSortDep.SelectedValue
            End If
        End If
        ' A month argument of 0, the default, falls back to the month dropdown's value, and the
        ' sort order is read from TBOrderTxt.
        DT = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth <> 0, parEMonth, DDLSortMonth.SelectedValue), workunitno, bgtunitno, parField, parWhereTxt, TBOrderTxt.Value)
        DataGrid1.DataSource = DT
        ' Only the data source is assigned and BindFlag is set; DataBind is not called in this
        ' method.
        BindFlag = True
    End Sub
End Class
