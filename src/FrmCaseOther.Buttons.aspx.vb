' Drives the toolbar buttons of a case page: add, edit, save, cancel, delete and search. Each
' handler first writes a work status string into ViewState. DisableGrid1LinkBtn reads that status
' to lock or unlock the row links of DataGrid1, and BtnAddStatus and BtnSaveStatus switch the
' controls between editing and browsing. strModFlag decides which of the three approval checkboxes
' the user may change. Child controls objCtrl1 to objCtrl9 are told to cancel or re-enter editing
' along with the page, and BindGrid1Data reloads the grid using the sort dropdowns.
Imports System.Web.UI.WebControls

Partial Public Class FrmCaseOther
    Inherits System.Web.UI.Page

    '---------------------------------------------------------------------
    '功能：共用變數記錄
    '時間：2009-04-10

    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        '列出決行狀態
        Me.CBAccPassFlag.Checked = IIf(parRow("acmPassFlag") & "" = "1", True, False)
        ' Copies the selected row's flags into the page. Each field is concatenated with "" so a
        ' DBNull becomes an empty string and reads as unchecked. A passed flag gets a tooltip of
        ' the form user｜date.
        If parRow("acmPassFlag") & "" = "1" Then
            CBAccPassFlag.Checked = True
            CBAccPassFlag.ToolTip = parRow("acmPassUser") & "｜" & parRow("acmPassDate") & ""
        Else
            CBAccPassFlag.Checked = False
            CBAccPassFlag.ToolTip = ""
        End If
        ' The secretary's confirmation is stored on the case's procurement row, not in acmProdKind (the separate-payment flag).
        Me.CBSecrearyFlag.Checked = IIf(MsDbFun.Scalar(Nothing, "Select acmProdAssFlag From actMainProd Where acmYear=@p0 And acmNo=@p1 And acmNo1=0", parRow("acmYear"), parRow("acmNo")) & "" = "1", True, False)

        ' The unit approval follows the same pattern as the accounting approval, using its own
        ' user and date columns.
        If parRow("acmUnitPassFlag") & "" = "1" Then
            CBAcmUnitPassFlag.Checked = True
            CBAcmUnitPassFlag.ToolTip = parRow("acmUnitPassUser") & "｜" & parRow("acmUnitPassDate") & ""
        Else
            CBAcmUnitPassFlag.Checked = False
            CBAcmUnitPassFlag.ToolTip = ""
        End If

        ' These optional checkboxes are looked up with FindControl and set only when present, so a
        ' page layout without them still works.
        Dim objChk As CheckBox = FindControl("CBAllowanceFlag")
        If Not objChk Is Nothing Then
            objChk.Checked = IIf(parRow("acmProdVisaKind") & "" = "1", True, False)
        End If

        objChk = FindControl("CBDocFlag")
        If Not objChk Is Nothing Then
            objChk.Checked = IIf(parRow("acmProdLevelKind") & "" = "1", True, False)
        End If

        objChk = FindControl("CBSeparateFlag")
        If Not objChk Is Nothing Then
            objChk.Checked = IIf(parRow("acmProdKind") & "" = "1", True, False)
        End If

        objChk = FindControl("CBAutoTempPay")
        If Not objChk Is Nothing Then
            objChk.Checked = IIf(parRow("acmAutoPrePayFlag") & "" = "1", True, False)
        End If

        ' Each dropdown is replaced with a single item holding the row's saved value, so the
        ' browse view shows the stored choice without loading the full list. Add and Edit call
        ' LoadDDLData afterwards.
        Dim objDDL As DropDownList = FindControl("DDLAcmProdDepCode")
        Dim objListItem As System.Web.UI.WebControls.ListItem
        If Not objDDL Is Nothing Then
            objListItem = New System.Web.UI.WebControls.ListItem
            objListItem.Text = parRow("baiName") & ""
            ' The value joins two codes with a colon, so kind code "K" and department code "01"
            ' give "K:01". The tooltip carries only the department code.
            objListItem.Value = parRow("acmBaseItemsKindCode") & ":" & parRow("acmProdDepCode") & ""

            objDDL.Items.Clear()
            objDDL.Items.Add(objListItem)
            objDDL.ToolTip = parRow("acmProdDepCode") & ""
        End If

        ' The visa kind and procurement method dropdowns are reduced to one item the same way,
        ' each with its code as value and tooltip.
        objDDL = FindControl("DDLAcmVisaKind")
        If Not objDDL Is Nothing Then
            objListItem = New System.Web.UI.WebControls.ListItem
            objListItem.Value = parRow("acmVisaKindCode") & ""
            objListItem.Text = parRow("vskName") & ""

            With objDDL
                .Items.Clear()
                .Items.Add(objListItem)
            End With

            objDDL.ToolTip = parRow("acmVisaKindCode") & ""
        End If

        objDDL = FindControl("DDLAcmProdMethod")
        If Not objDDL Is Nothing Then
            objListItem = New System.Web.UI.WebControls.ListItem
            objListItem.Value = parRow("acmProdMethodCode") & ""
            objListItem.Text = parRow("pcmName") & ""

            With objDDL
                .Items.Clear()
                .Items.Add(objListItem)
            End With

            objDDL.ToolTip = parRow("acmProdMethodCode") & ""
        End If
    End Sub

    ''' <summary>
    ''' Puts the page into editing mode. Add, Edit, Delete, Search and Print are disabled, and Save
    ''' and Cancel are enabled.
    ''' </summary>
    Private Sub BtnAddStatus()
        Me.BtnAdd.Enabled = False
        Me.BtnEdit.Enabled = False
        Me.BtnDelete.Enabled = False
        Me.BtnSave.Enabled = True
        Me.BtnCancel.Enabled = True
        Me.BtnSearch.Enabled = False
        Me.BtnPrint1.Disabled = True
        ' AutoPostBack is turned off so that toggling an approval box while editing only takes
        ' effect on Save. BtnSaveStatus turns it back on for the box that the mode allows.
        Me.CBAccPassFlag.AutoPostBack = False
        Me.CBSecrearyFlag.AutoPostBack = False
        Me.CBAcmUnitPassFlag.AutoPostBack = False

        ' Mode "2" may change the accounting approval, "3" the secretary flag and "5" the unit
        ' approval. Any other mode locks all three.
        If strModFlag = "2" Then
            Me.CBAccPassFlag.Enabled = True
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcmUnitPassFlag.Enabled = False

            ' In mode 2, strAutoPassByModify "1" pre-checks the accounting approval whenever
            ' editing starts.
            If strAutoPassByModify = "1" Then Me.CBAccPassFlag.Checked = True
        ElseIf strModFlag = "3" Then
            Me.CBAccPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = True
            Me.CBAcmUnitPassFlag.Enabled = False
        ElseIf strModFlag = "5" Then
            Me.CBAccPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcmUnitPassFlag.Enabled = True
        Else
            Me.CBAccPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcmUnitPassFlag.Enabled = False
        End If

        ' Optional flag checkboxes become editable only if the layout contains them.
        Dim objChk As CheckBox = FindControl("CBAllowanceFlag")
        If Not objChk Is Nothing Then
            objChk.Enabled = True
        End If

        objChk = FindControl("CBDocFlag")
        If Not objChk Is Nothing Then
            objChk.Enabled = True
        End If

        objChk = FindControl("CBSeparateFlag")
        If Not objChk Is Nothing Then
            objChk.Enabled = True
        End If

        objChk = FindControl("CBAddVisa")
        If Not objChk Is Nothing Then
            objChk.Enabled = True
        End If

        objChk = FindControl("CBEPayment")
        If Not objChk Is Nothing Then
            objChk.Enabled = True
        End If

        objChk = FindControl("CBAutoTempPay")
        If Not objChk Is Nothing Then
            ' A non-empty default pre-pay flag locks the auto temporary payment box, so its value
            ' comes from the default set in BtnAdd_Click rather than from the user.
            If strDefAcvPrePayFlag <> "" Then objChk.Enabled = False Else objChk.Enabled = True
        End If

        ' Sort filters and the search text are frozen while editing, so the grid cannot be
        ' re-filtered under an unsaved record.
        Me.DDLSortMonth.Enabled = False
        Me.DDLSortDep.Enabled = False
        Me.DDLSortAccPassFlag.Enabled = False
        Me.TBSearchSql.Enabled = False
        DisableGrid1Caption(False, 2)
        GetCurrentIndex()
    End Sub

    ''' <summary>
    ''' Returns the page to browsing mode, reversing BtnAddStatus. Only the approval box matching
    ''' strModFlag stays enabled, with AutoPostBack on so a click posts back immediately.
    ''' </summary>
    Private Sub BtnSaveStatus()
        Me.BtnAdd.Enabled = True
        Me.BtnEdit.Enabled = True
        Me.BtnDelete.Enabled = True
        Me.BtnSave.Enabled = False
        Me.BtnCancel.Enabled = False
        Me.BtnSearch.Enabled = True
        Me.BtnPrint1.Disabled = False
        If strModFlag = "2" Then
            Me.CBAccPassFlag.Enabled = True
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAccPassFlag.AutoPostBack = True
            Me.CBAcmUnitPassFlag.Enabled = False
        ElseIf strModFlag = "3" Then
            Me.CBAccPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = True
            Me.CBSecrearyFlag.AutoPostBack = True
            Me.CBAcmUnitPassFlag.Enabled = False
        ElseIf strModFlag = "5" Then
            Me.CBAccPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcmUnitPassFlag.Enabled = True
            Me.CBAcmUnitPassFlag.AutoPostBack = True
        Else
            Me.CBAccPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcmUnitPassFlag.Enabled = False
        End If

        ' All optional flag checkboxes become read-only again while browsing.
        Dim objChk As CheckBox = FindControl("CBAllowanceFlag")
        If Not objChk Is Nothing Then
            objChk.Enabled = False
        End If

        objChk = FindControl("CBDocFlag")
        If Not objChk Is Nothing Then
            objChk.Enabled = False
        End If

        objChk = FindControl("CBSeparateFlag")
        If Not objChk Is Nothing Then
            objChk.Enabled = False
        End If

        objChk = FindControl("CBAddVisa")
        If Not objChk Is Nothing Then
            objChk.Enabled = False
        End If

        objChk = FindControl("CBEPayment")
        If Not objChk Is Nothing Then
            objChk.Enabled = False
        End If

        objChk = FindControl("CBAutoTempPay")
        If Not objChk Is Nothing Then
            objChk.Enabled = False
        End If
        ' Sort filters and search text are re-enabled, so the grid can be filtered again.
        Me.DDLSortMonth.Enabled = True
        Me.DDLSortDep.Enabled = True
        Me.DDLSortAccPassFlag.Enabled = True
        Me.TBSearchSql.Enabled = True
    End Sub

    ''' <summary>
    ''' Resets the approval checkboxes, their tooltips, the optional flag boxes and the pass date
    ''' and memo text boxes before a new record is entered.
    ''' </summary>
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
        Me.CBAccPassFlag.Checked = False
        Me.CBAccPassFlag.ToolTip = ""
        Me.CBSecrearyFlag.Checked = False
        Me.CBSecrearyFlag.ToolTip = ""

        Me.CBAcmUnitPassFlag.Checked = False
        Me.CBAcmUnitPassFlag.ToolTip = ""

        Dim objChk As CheckBox = FindControl("CBAllowanceFlag")
        If Not objChk Is Nothing Then
            objChk.Checked = False
        End If

        objChk = FindControl("CBDocFlag")
        If Not objChk Is Nothing Then
            objChk.Checked = False
        End If

        objChk = FindControl("CBSeparateFlag")
        If Not objChk Is Nothing Then
            objChk.Checked = False
        End If

        objChk = FindControl("CBAddVisa")
        If Not objChk Is Nothing Then
            objChk.Checked = False
        End If

        objChk = FindControl("CBEPayment")
        If Not objChk Is Nothing Then
            objChk.Checked = False
        End If

        objChk = FindControl("CBAutoTempPay")
        If Not objChk Is Nothing Then
            objChk.Checked = False
        End If

        ' The pass date and memo boxes are also optional and are cleared only when found.
        Dim objTextBox1 As TextBox = FindControl("TBAcmPassDate")
        If Not objTextBox1 Is Nothing Then
            objTextBox1.Text = ""
        End If

        objTextBox1 = FindControl("TBAcmPassMemo")
        If Not objTextBox1 Is Nothing Then
            objTextBox1.Text = ""
        End If

        '=======================================================
    End Sub


    ''' <summary>
    ''' The status must be "add" before DisableGrid1LinkBtn runs, so that every row link is disabled
    ''' during entry.
    ''' </summary>
    Private Sub BtnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        Me.ViewState("strWorkStatus") = "add"
        ' Clearing comes before BtnAddStatus, whose mode 2 auto-pass check would otherwise be
        ' cleared. The mode block below then sets the final defaults anyway.
        TxtClear(True)
        GetCurrentIndex()
        DisableGrid1LinkBtn()
        BtnAddStatus()

        ' Sets default approvals for a new record. Mode 2 pre-checks all three boxes, mode 3 the
        ' secretary flag, mode 5 the unit approval, and any other mode none.
        If strModFlag = "2" Then
            Me.CBAccPassFlag.Checked = True
            Me.CBSecrearyFlag.Checked = True
            Me.CBAcmUnitPassFlag.Checked = True
            Me.CBAccPassFlag.AutoPostBack = False
        ElseIf strModFlag = "3" Then
            Me.CBAccPassFlag.Checked = False
            Me.CBSecrearyFlag.Checked = True
            Me.CBSecrearyFlag.AutoPostBack = False
        ElseIf strModFlag = "5" Then
            Me.CBAccPassFlag.Checked = False
            Me.CBSecrearyFlag.Checked = False
            Me.CBAcmUnitPassFlag.Checked = True

        Else
            Me.CBAccPassFlag.Checked = False
            Me.CBSecrearyFlag.Checked = False
            Me.CBAcmUnitPassFlag.Checked = False
        End If

        ' The auto temporary payment box is checked by default only when strDefAcvPrePayFlag is
        ' exactly "1". TxtClear has already unchecked it.
        Dim objChk As CheckBox = FindControl("CBAutoTempPay")
        If Not objChk Is Nothing Then
            If strDefAcvPrePayFlag = "1" Then objChk.Checked = True
        End If

        '--------------------------------------------------------

        LoadDDLData()
        ' Dropdown lists are loaded before the controls are told the work status, with 1 as the
        ' second argument.
        SetAllCtrlVariable(Me.ViewState("strWorkStatus"), 1)
        Me.LBDataMsg.Text = ""
    End Sub

    ''' <summary>
    ''' Starts editing the selected row. Unlike BtnAdd_Click it does not call TxtClear, so the row's
    ''' current values stay in the controls.
    ''' </summary>
    Private Sub BtnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        Dim strChkAccStatusResult As String

        ' Editing needs a selected index inside the current page. An empty grid or an out-of-range
        ' selection only shows a message.
        If DataGrid1.Items.Count > 0 Then
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                ToolsFun.WebMsgFun.Show("請點選一筆資料。")
                Exit Sub
            End If
        Else
            ToolsFun.WebMsgFun.Show("請點選一筆資料。")
            Exit Sub
        End If

        ' With power checking on, a count above zero from CheckActNotPowerCnt blocks the change. A
        ' zero intUsePowerNo is passed as 1.
        If strchkPowerFlag = "1" Then
            If BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(intDefYear, objCtrl1.GetAcmWordNum, 0, intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo), "Default") > 0 Then
                ToolsFun.WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                Exit Sub
            End If
        End If

        ' With strSentFlag "1", ChkAccSatatus must return "OK". Any other text it returns is shown
        ' to the user as the reason.
        If strSentFlag = "1" Then
            strChkAccStatusResult = ChkAccSatatus()

            If strChkAccStatusResult <> "OK" Then
                ToolsFun.WebMsgFun.Show(strChkAccStatusResult)
                Exit Sub
            End If
        End If

        ' The status becomes "edit" only after the selection, power and account status checks all
        ' pass. It must be set before DisableGrid1LinkBtn, which reads it to disable every row
        ' link while editing.
        Me.ViewState("strWorkStatus") = "edit"
        DisableGrid1LinkBtn()
        BtnAddStatus()

        LoadDDLData()

        SetAllCtrlVariable(Me.ViewState("strWorkStatus"), 1)
    End Sub

    ''' <summary>
    ''' Setting the status to "cancel" re-enables the row links, and the grid is rebound to discard
    ''' unsaved changes.
    ''' </summary>
    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        Me.ViewState("strWorkStatus") = "cancel"
        DisableGrid1LinkBtn()
        BindGrid1Data()
        BtnSaveStatus()

        ' objCtrl1 and objCtrl2 are called without a Nothing check, so they must exist. objCtrl3
        ' to objCtrl9 are optional.
        objCtrl1.CancelData()
        objCtrl2.CancelData()
        If Not objCtrl3 Is Nothing Then objCtrl3.CancelData()
        If Not objCtrl4 Is Nothing Then objCtrl4.CancelData()

        If Not objCtrl5 Is Nothing Then objCtrl5.CancelData()
        If Not objCtrl6 Is Nothing Then objCtrl6.CancelData()
        If Not objCtrl7 Is Nothing Then objCtrl7.CancelData()
        If Not objCtrl8 Is Nothing Then objCtrl8.CancelData()
        If Not objCtrl9 Is Nothing Then objCtrl9.CancelData()
    End Sub

    ''' <summary>
    ''' Validates the input and writes the record, then returns to browsing. The status stays "add"
    ''' or "edit" until the write succeeds.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim strChkData As String

        ' Runs while the status is still "add" or "edit", so the row links stay disabled during
        ' validation.
        DisableGrid1LinkBtn()
        strChkData = CheckAllInputData()

        ' CheckAllInputData returns "OK" or a message. On a message, nothing is saved and the page
        ' stays in editing mode.
        If strChkData = "OK" Then
            If Me.ViewState("strWorkStatus") = "edit" Then
                ' A result of "N" counts as a failed write. The child controls are put back into
                ' editing and the handler exits without changing the status, so the user can
                ' correct the data and save again.
                If UpdateEditData() = "N" Then
                    If Not objCtrl1 Is Nothing Then objCtrl1.BtnAddStatus()
                    If Not objCtrl2 Is Nothing Then objCtrl2.BtnAddStatus()
                    If Not objCtrl3 Is Nothing Then objCtrl3.BtnAddStatus()
                    If Not objCtrl4 Is Nothing Then objCtrl4.BtnAddStatus()


                    If Not objCtrl5 Is Nothing Then objCtrl5.BtnAddStatus()
                    If Not objCtrl6 Is Nothing Then objCtrl6.BtnAddStatus()
                    If Not objCtrl7 Is Nothing Then objCtrl7.BtnAddStatus()
                    If Not objCtrl8 Is Nothing Then objCtrl8.BtnAddStatus()
                    If Not objCtrl9 Is Nothing Then objCtrl9.BtnAddStatus()

                    Exit Sub
                Else
                    ' The saved case's word number is kept in strLoadAddMe.
                    strLoadAddMe = objCtrl1.GetAcmWordNum
                End If
            ElseIf Me.ViewState("strWorkStatus") = "add" Then

                If UpdateAddData() = "N" Then
                    If Not objCtrl1 Is Nothing Then objCtrl1.BtnAddStatus()
                    If Not objCtrl2 Is Nothing Then objCtrl2.BtnAddStatus()
                    If Not objCtrl3 Is Nothing Then objCtrl3.BtnAddStatus()
                    If Not objCtrl4 Is Nothing Then objCtrl4.BtnAddStatus()


                    If Not objCtrl5 Is Nothing Then objCtrl5.BtnAddStatus()
                    If Not objCtrl6 Is Nothing Then objCtrl6.BtnAddStatus()
                    If Not objCtrl7 Is Nothing Then objCtrl7.BtnAddStatus()
                    If Not objCtrl8 Is Nothing Then objCtrl8.BtnAddStatus()
                    If Not objCtrl9 Is Nothing Then objCtrl9.BtnAddStatus()

                    Exit Sub
                Else
                    strLoadAddMe = objCtrl1.GetAcmWordNum

                    ' For a new record, the year and case number are also remembered and the grid
                    ' index cleared.
                    intAddAcmYear = intDefYear
                    intAddAcmNo = objCtrl1.GetAcmNo
                    ClearGrid1Index()
                End If
            End If

            ' Reached after a successful write. The status becomes "save", so the row links are
            ' enabled again after the rebind.
            Me.ViewState("strWorkStatus") = "save"

            BindGrid1Data()
            BtnSaveStatus()
        Else
            ' The validation message is shown as returned by CheckAllInputData.
            ToolsFun.WebMsgFun.Show(strChkData)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the current record after the same power and account status checks as Edit. The rows
    ''' on the current page only need to be non-empty.
    ''' </summary>
    Private Sub BtnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        Dim strChkAccStatusResult As String

        If DataGrid1.Items.Count > 0 Then
            If strchkPowerFlag = "1" Then
                If BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(intDefYear, objCtrl1.GetAcmWordNum, 0, intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo), "Default") > 0 Then
                    ToolsFun.WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                    Exit Sub
                End If
            End If

            If strSentFlag = "1" Then
                strChkAccStatusResult = ChkAccSatatus()

                If strChkAccStatusResult <> "OK" Then
                    ToolsFun.WebMsgFun.Show(strChkAccStatusResult)
                    Exit Sub
                End If
            End If

            Me.ViewState("strWorkStatus") = "Delete"

            UpdateDeleteData()

            ' When the row being deleted is the only one on a page other than the first, the grid
            ' steps back one page. For example, page index 2 with one item moves to page index 1.
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If
            BindGrid1Data()

            ' The status is cleared after the rebind, so later link handling treats the page as
            ' browsing.
            Me.ViewState("strWorkStatus") = ""
        Else
            ToolsFun.WebMsgFun.Show("無資料可刪除")
        End If
    End Sub

    ''' <summary>
    ''' Resets the sort filters: department and month go to their first item, and the approval
    ''' filter goes to its last item.
    ''' </summary>
    Private Sub BtnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        DDLSortDep.SelectedIndex = 0
        DDLSortMonth.SelectedIndex = 0
        ' The "search" status makes DisableGrid1LinkBtn disable the row links, as add and edit do.
        DDLSortAccPassFlag.SelectedIndex = DDLSortAccPassFlag.Items.Count - 1
        Me.ViewState("strWorkStatus") = "search"
        ClearGrid1Index()
    End Sub

    ''' <summary>
    ''' The row links are enabled for any status other than "add", "edit" or "search". The first
    ''' control in each row's first cell must be a LinkButton, or CType throws.
    ''' </summary>
    Private Sub DisableGrid1LinkBtn()
        Dim intItem As Integer

        With DataGrid1
            For intItem = 0 To .Items.Count - 1
                If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
                    CType(.Items(intItem).Cells(0).Controls(0), LinkButton).Enabled = True
                Else
                    CType(.Items(intItem).Cells(0).Controls(0), LinkButton).Enabled = False
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Fills DataGrid1's data source from LoadGrid1Data using the sort dropdowns. The sort order is
    ''' read from TBOrderTxt.Value.
    ''' </summary>
    Private Sub BindGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSMonth As Integer = Nothing, Optional ByVal parEMonth As Integer = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim strTmpWhere As String = ""

        parWhereTxt += strTmpWhere
        Dim tmpDataTable As DataTable
        Dim tmpWorkUnitNo As String = ""
        Dim tmpBgtUnitNo As String = ""
        ' Mode "5" always filters by budget unit. Other modes filter by work unit when
        ' strLoadSortDepFlag is 0, and by budget unit otherwise.
        If strModFlag = "5" Then
            tmpBgtUnitNo = DDLSortDep.SelectedValue
        Else
            If strLoadSortDepFlag = 0 Then
                tmpWorkUnitNo = DDLSortDep.SelectedValue
            Else
                tmpBgtUnitNo = DDLSortDep.SelectedValue
            End If
        End If

        ' An Integer compared with Nothing is compared with 0, so a call with no end month, such
        ' as BindGrid1Data(), uses the month dropdown's value converted by CInt.
        tmpDataTable = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, CInt(IIf(parEMonth <> Nothing, parEMonth, DDLSortMonth.SelectedValue)), tmpWorkUnitNo, tmpBgtUnitNo, parField, parWhereTxt, Me.TBOrderTxt.Value)
        DataGrid1.DataSource = tmpDataTable
        ' BindFlag records that a new data source has been assigned.
        BindFlag = True
    End Sub
    '=======================================================
End Class
