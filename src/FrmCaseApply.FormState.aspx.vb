' Loads one case record from a data row into the entry form and switches the form between an
' editing state and a browsing state. ShowGridSelectData copies row columns into text boxes, check
' boxes and single-item drop-down lists. BtnAddStatus unlocks the entry fields and Save/Cancel,
' and locks Add, Edit, Delete, Search, Print and the sort lists. BtnSaveStatus reverses those
' settings. In both states the shared strModFlag decides which approval check box ("2", "3" or
' "5") may be used, and strDefUserLevel with two configuration flags decides whether the mark date
' and handler name can be edited.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DB.Base.BIZ.BaseBiz
Imports DB.BaseSql.DAT
Imports DB.BaseSql.DAT.BaseActDT
Imports DB.LSBAct.DAT.LSBActDT
Imports DB.SystemData.DAT.SystemDataDT
Imports DB.ActFun.BIZ.ActFunBiz
Imports DB.ActFun.DAT.ActFunDT
Imports DB.ActComFun.DAT.ActComFunDT
Imports BL.ActFunBIZ.ActFunBiz
Imports BL.ActOldFormUtilityFun.DAT.ActOldFormUtilityFunDT
Imports TM.Controller
Imports TM.Controller.TimeExceptionHandler

Imports DB.DbSum.DAT
Imports DB.DbSum.DAT.DbSumDT

Partial Class FrmCaseApply
    Inherits System.Web.UI.Page


#Region "Save"

    ''' <summary>
    ''' Each column is read as Item(...) &amp; "", so a DBNull value becomes an empty string instead
    ''' of raising. Optional controls are fetched with FindControl and set only when found, so the
    ''' page may leave them out. Each drop-down list is cleared and given one item built from the
    ''' row, so it shows the stored value whether or not the list held it before.
    ''' </summary>
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        TBAcmWordNum.Text = parRow.Item("acmWordNum") & ""
        ' The text shows the word number, and the ToolTip holds the row's acmNo out of view.
        TBAcmWordNum.ToolTip = parRow.Item("acmNo") & ""

        Dim lvTb As TextBox
        lvTb = CType(FindControl("TBWordSubNum"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Text = parRow.Item("acmWordNumSubNo") & ""
        End If
        TBAcmMarkDate.Text = WDateToCDate(parRow.Item("acmMarkDate") & "")
        TBAcmTopWordNum.Text = parRow.Item("acmSourWordNum") & ""
        ' Same split as above: the text shows acmSourWordNum and the ToolTip keeps acmTopWordNum.
        ' CBAddVisa further down reads this Text.
        TBAcmTopWordNum.ToolTip = parRow.Item("acmTopWordNum") & ""
        ' Val reads the leading number, so an empty or non-numeric value shows as "0". The "#,0"
        ' format adds group separators and rounds away decimals, e.g. 12345.6 gives "12,346".
        TBAcmMoney.Text = Format(Val(parRow.Item("acmMoney") & ""), "#,0")
        lvTb = CType(FindControl("TBAcmMemo"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Text = parRow.Item("acmMemo") & ""
        End If
        lvTb = CType(FindControl("TBAcmSubMemo"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Text = parRow.Item("acmSubMemo") & ""
        End If
        lvTb = CType(FindControl("TBAcmPayName"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Text = parRow.Item("acmPayName") & ""
        End If

        Dim lvDDLItem As ListItem

        ' Clearing before the add leaves exactly one item, which is therefore the selected one:
        ' text DepName, value acmWorkUnitNo.
        lvDDLItem = New ListItem
        lvDDLItem.Text = parRow.Item("DepName") & ""
        lvDDLItem.Value = parRow.Item("acmWorkUnitNo") & ""
        DDLWorkDep.Items.Clear()
        DDLWorkDep.Items.Add(lvDDLItem)

        Dim lvDdl As DropDownList
        lvDdl = CType(FindControl("DDLStaffName"), DropDownList)
        If Not lvDdl Is Nothing Then
            lvDDLItem = New ListItem
            ' The text joins two columns with a space and the value keeps acmEmpNo alone, e.g.
            ' "A1" and "B2" give text "A1 B2" and value "A1". The telephone lookup below uses that
            ' value.
            lvDDLItem.Text = parRow.Item("acmEmpNo") & " " & parRow.Item("acmWorkUserNo") & ""
            lvDDLItem.Value = parRow.Item("acmEmpNo") & ""
            lvDdl.Items.Clear()
            lvDdl.Items.Add(lvDDLItem)
            lvDdl.ToolTip = parRow.Item("acmEmpNo") & ""
        End If
        '-- 抓承辦員額
        '-- 抓電話
        lvTb = CType(FindControl("TBTel"), TextBox)
        If Not lvTb Is Nothing Then
            If Not lvDdl Is Nothing Then
                ' This reads the staff list filled just above, so it must stay after that fill and
                ' before lvDdl is reused for DDLAcmProdDepCode. The list holds one item, so
                ' SelectedValue is the row's acmEmpNo.
                lvTb.Text = GetWorkUserTel(lvDdl.SelectedValue)
            End If
        End If

        '-- end 抓承辦員額
        TBEmpName.Text = parRow.Item("acmWorkUserNo") & ""

        ' Only the exact text "1" counts as passed. Any other value, including an empty one from
        ' DBNull, unchecks the box and clears its ToolTip.
        If (parRow.Item("acmPassFlag") & "" = "1") Then
            CBAccPassFlag.Checked = True
            ' The ToolTip records who passed the case and when, joined by a full-width bar.
            CBAccPassFlag.ToolTip = parRow.Item("acmPassUser") & "｜" & parRow.Item("acmPassDate") & ""
        Else
            CBAccPassFlag.Checked = False
            CBAccPassFlag.ToolTip = ""
        End If

        '-- 單據設定(隱藏欄位)
        Dim lvCb As CheckBox
        lvCb = CType(FindControl("CBAllowanceFlag"), CheckBox)
        If Not lvCb Is Nothing Then
            ' The ToolTip stores the numeric flag as text, and the next line compares that text
            ' back to zero. So 0, an empty column or a non-numeric column leaves the box
            ' unchecked, while any nonzero number, e.g. 2, checks it. The flag boxes below follow
            ' the same pattern.
            lvCb.ToolTip = Val(parRow.Item("acmProdVisaKind") & "")
            lvCb.Checked = IIf(lvCb.ToolTip = 0D, False, True)
        End If

        'Doc
        lvCb = CType(FindControl("CBDocFlag"), CheckBox)
        If Not lvCb Is Nothing Then
            ' Same ToolTip-then-compare pattern, using acmProdLevelKind.
            lvCb.ToolTip = Val(parRow.Item("acmProdLevelKind") & "")
            lvCb.Checked = IIf(lvCb.ToolTip = 0D, False, True)
        End If

        'Sep
        lvCb = CType(FindControl("CBSeparateFlag"), CheckBox)
        If Not lvCb Is Nothing Then
            ' Same pattern, using acmProdKind.
            lvCb.ToolTip = Val(parRow.Item("acmProdKind") & "")
            lvCb.Checked = IIf(lvCb.ToolTip = 0D, False, True)
        End If

        lvCb = CType(FindControl("CBAddVisa"), CheckBox)
        If Not lvCb Is Nothing Then
            ' Depends on TBAcmTopWordNum already being filled from acmSourWordNum above. Text made
            ' only of spaces counts as empty because of Trim.
            If Trim(TBAcmTopWordNum.Text) <> "" Then
                lvCb.Checked = True
            Else
                lvCb.Checked = False
            End If
        End If

        TBAcmPassDate.Text = WDateToCDate(parRow.Item("acmPassDate") & "")

        '-- 單位主管審核(2008-7-18)
        If (parRow.Item("acmUnitPassFlag") & "" = "1") Then
            CBAcmUnitPassFlag.Checked = True
            CBAcmUnitPassFlag.ToolTip = parRow.Item("acmUnitPassUser") & "｜" & parRow.Item("acmUnitPassDate") & ""
        Else
            CBAcmUnitPassFlag.Checked = False
            CBAcmUnitPassFlag.ToolTip = ""
        End If

        '-- 顯示同文號案件編號
        LBShowAllAcmWord.Text = GetAllAcmWordNum(parRow.Item("acmWordNum") & "")

        'E-Payment
        lvCb = CType(FindControl("CBEPayment"), CheckBox)
        If Not lvCb Is Nothing Then
            ' Same ToolTip-then-compare pattern for the e-payment flag, and for the two flags that
            ' follow.
            lvCb.ToolTip = Val(parRow.Item("acmEtcPayment") & "")
            lvCb.Checked = IIf(lvCb.ToolTip = 0D, False, True)
        End If

        'AutoBid
        lvCb = CType(FindControl("CBAutoBid"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.ToolTip = Val(parRow.Item("acmAutoBidFlag") & "")
            lvCb.Checked = IIf(lvCb.ToolTip = 0D, False, True)
        End If


        'AutoTemp
        lvCb = CType(FindControl("CBAutoTempPay"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.ToolTip = Val(parRow.Item("acmAutoPrePayFlag") & "")
            lvCb.Checked = IIf(lvCb.ToolTip = 0D, False, True)
        End If

        'Self Produce Flag
        lvCb = CType(FindControl("CBSelfProdFlag"), CheckBox)
        If Not lvCb Is Nothing Then
            ' Same pattern for acmSelfProdFlag.
            lvCb.ToolTip = Val(parRow.Item("acmSelfProdFlag") & "")
            lvCb.Checked = IIf(lvCb.ToolTip = 0D, False, True)
        End If

        'acmProdDepCode
        lvDdl = CType(FindControl("DDLAcmProdDepCode"), DropDownList)
        If Not lvDdl Is Nothing Then
            lvDDLItem = New ListItem
            lvDDLItem.Text = parRow.Item("baiName") & ""
            ' The value joins the kind code and the department code with ":", e.g. "A" and "12"
            ' give "A:12". The ToolTip keeps only "12".
            lvDDLItem.Value = parRow.Item("acmBaseItemsKindCode") & ":" & parRow.Item("acmProdDepCode") & ""
            lvDdl.Items.Clear()
            lvDdl.Items.Add(lvDDLItem)
            lvDdl.ToolTip = parRow.Item("acmProdDepCode") & ""
        End If

        'acmVisaKindCode
        lvDdl = CType(FindControl("DDLAcmVisaKind"), DropDownList)
        If Not lvDdl Is Nothing Then
            lvDDLItem = New ListItem
            ' The list holds one item taken from the stored code and name, and the code is
            ' repeated in the ToolTip.
            lvDDLItem.Value = parRow.Item("acmVisaKindCode") & ""
            lvDDLItem.Text = parRow.Item("vskName") & ""
            With lvDdl
                .Items.Clear()
                .Items.Add(lvDDLItem)
            End With
            lvDdl.ToolTip = parRow.Item("acmVisaKindCode") & ""
        End If

        'acmProdMethodCode
        lvDdl = CType(FindControl("DDLAcmProdMethod"), DropDownList)
        If Not lvDdl Is Nothing Then
            lvDDLItem = New ListItem
            lvDDLItem.Value = parRow.Item("acmProdMethodCode") & ""
            lvDDLItem.Text = parRow.Item("pcmName") & ""

            With lvDdl
                .Items.Clear()
                .Items.Add(lvDDLItem)
            End With
            lvDdl.ToolTip = parRow.Item("acmProdMethodCode") & ""
        End If
        'acpPayHour,acpReturnDate

        lvTb = CType(FindControl("TBAcpPayHour"), TextBox)
        If Not lvTb Is Nothing Then
            ' If reading the column fails, for example when the row's table has no acpPayHour
            ' column, the box is left empty instead of the whole fill stopping.
            Try
                lvTb.Text = parRow.Item("acpPayHour") & ""
            Catch ex As Exception
                lvTb.Text = ""
            End Try
        End If

        lvTb = CType(FindControl("TBAcpReturnDate"), TextBox)
        If Not lvTb Is Nothing Then
            ' Same guard for acpReturnDate.
            Try
                lvTb.Text = parRow.Item("acpReturnDate") & ""
            Catch ex As Exception
                lvTb.Text = ""
            End Try
        End If


        '2010/2/24 請購科別　以記錄資料為主
        lvDdl = CType(FindControl("DDLRequireDep"), DropDownList)
        If Not lvDdl Is Nothing Then
            lvDDLItem = New ListItem
            ' The request department is rebuilt from the stored name and code, not from the
            ' current department list.
            lvDDLItem.Text = parRow.Item("acmRequireDepName") & ""  '-- add 2011.02.17
            lvDDLItem.Value = parRow.Item("acmRequireDepCode") & ""
            lvDdl.Items.Clear()
            lvDdl.Items.Add(lvDDLItem)
        End If

        '-- 請購人員： txt 記錄資料
        lvTb = CType(FindControl("TBRequireUserName"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Text = parRow.Item("acmRequireUserName") & ""
        End If
        '-- 顯示需求日期 add 2011-02-17
        lvTb = CType(FindControl("TBAcmRequireDate"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Text = WDateToCDate(parRow.Item("acmRequireDate") & "")
        End If

        '2013-05-08  案分
        Dim ldrAcmCateGrpFlag As String = parRow.Item("acmCateGrpFlag").ToString

        ' Empty or "0" maps to state 0 (first list entry), and any other value, e.g. "2", maps to
        ' state 1. TBCateGrpFlag holds the same 0/1 as text.
        If ldrAcmCateGrpFlag.Length = 0 OrElse ldrAcmCateGrpFlag = "0" Then
            TBCateGrpFlag.Text = "0"
            CBCateGrpFlag.SelectedIndex = 0
        Else
            TBCateGrpFlag.Text = "1"
            CBCateGrpFlag.SelectedIndex = 1
        End If

    End Sub

    ''' <summary>
    ''' Switches the form into editing: Save and Cancel on, record and print actions off, entry
    ''' fields enabled. It does not load data. The grid captions and the current row index are
    ''' handled at the end.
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

        ' AutoPostBack is turned off on all three approval boxes while editing, so ticking one
        ' does not post back before Save. BtnSaveStatus turns it back on only for the box that
        ' belongs to the mode.
        CBAccPassFlag.AutoPostBack = False
        CBSecrearyFlag.AutoPostBack = False
        CBAcmUnitPassFlag.AutoPostBack = False
        ' strModFlag selects the one approval box that may be changed: "2" the accounting pass,
        ' "3" the secretary box, "5" the unit pass. Any other value locks all three.
        If strModFlag = "2" Then
            CBAccPassFlag.Enabled = True
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False
            ' When strAutoPassByModify is "1", mode "2" ticks the accounting pass on entering
            ' edit. Nothing here unticks it in the other case.
            If strAutoPassByModify = "1" Then
                CBAccPassFlag.Checked = True
            End If

            CBCateGrpFlag.Visible = True
            CBCateGrpFlag.Enabled = True
            ' In mode "2", a new record (ViewState "strWorkStatus" = "add") starts at the first
            ' category option. An edit keeps the index loaded by ShowGridSelectData.
            If Me.ViewState("strWorkStatus") = "add" Then
                CBCateGrpFlag.SelectedIndex = 0
            End If
        ElseIf strModFlag = "3" Then
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = True
            CBAcmUnitPassFlag.Enabled = False
        ElseIf strModFlag = "5" Then
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = True
        Else
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False
        End If

        Dim lvCb As CheckBox

        lvCb = CType(FindControl("CBAllowanceFlag"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.Enabled = True
        End If

        lvCb = CType(FindControl("CBDocFlag"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.Enabled = True
        End If

        lvCb = CType(FindControl("CBSeparateFlag"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.Enabled = True
        End If

        lvCb = CType(FindControl("CBAddVisa"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.Enabled = True
        End If

        Dim lvTb As TextBox

        lvTb = CType(FindControl("TBAcmMarkDate"), TextBox)
        If Not lvTb Is Nothing Then
            ' The mark date can be edited when strEnableMarkDate is "1" or the user level is 2 or
            ' lower. For example, a level-1 user may edit it even when the flag is not "1".
            If strEnableMarkDate = "1" OrElse strDefUserLevel <= 2 Then '-- 是否可修改記錄日期(預設為否)
                lvTb.Enabled = True
            Else
                lvTb.Enabled = False
            End If
        End If

        TBAcmMemo.Enabled = True
        TBAcmTopWordNum.Enabled = True
        DDLWorkDep.Enabled = True

        '-- 出款人要可以改
        lvTb = CType(FindControl("TBAcmPayName"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Enabled = True
        End If

        '-- 類別
        Dim lvDdl As DropDownList
        lvDdl = CType(FindControl("DDLSubCat"), DropDownList)
        If Not lvDdl Is Nothing Then
            lvDdl.Enabled = True
        End If
        ' The sort and filter lists are locked while a record is being edited. BtnSaveStatus
        ' unlocks them.
        DDLSortMonth.Enabled = False
        DDLSortDep.Enabled = False
        DDLSortPassFlag.Enabled = False
        ' BtnPhrase is an HTML input button, so it is switched with Disabled, which has the
        ' opposite sense to Enabled.
        BtnPhrase.Disabled = False

        Dim lvhtmlButton As HtmlControls.HtmlInputButton
        lvhtmlButton = CType(FindControl("BtnTel"), HtmlControls.HtmlInputButton)
        If Not lvhtmlButton Is Nothing Then
            lvhtmlButton.Disabled = False
        End If

        lvTb = CType(FindControl("TBAcmSubMemo"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Enabled = True
        End If

        lvhtmlButton = CType(FindControl("BtnSubPhrase"), HtmlControls.HtmlInputButton)
        If Not lvhtmlButton Is Nothing Then
            lvhtmlButton.Disabled = False
        End If

        '-- 經辦
        lvTb = CType(FindControl("TBEmpName"), TextBox)
        If Not lvTb Is Nothing Then
            ' Same rule as the mark date, using strEnableWorkUserName.
            If strEnableWorkUserName = "1" OrElse strDefUserLevel <= 2 Then '-- 是否可修改經辦(預設為否)
                lvTb.Enabled = True
            Else
                lvTb.Enabled = False
            End If
        End If
        '-- 承辦員額
        lvDdl = CType(FindControl("DDLStaffName"), DropDownList)
        If Not lvDdl Is Nothing Then
            lvDdl.Enabled = True
        End If

        ' The search text is locked during editing and unlocked again in BtnSaveStatus.
        TBSearchSql.Enabled = False

        'E-Payment
        lvCb = CType(FindControl("CBEPayment"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.Enabled = True
        End If

        'AutoBid
        lvCb = CType(FindControl("CBAutoBid"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.Enabled = True
        End If

        'AutoTemp
        lvCb = CType(FindControl("CBAutoTempPay"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.Enabled = True
        End If

        'acmProdDepCode
        lvDdl = CType(FindControl("DDLAcmProdDepCode"), DropDownList)
        If Not lvDdl Is Nothing Then
            lvDdl.Enabled = True
        End If

        'acmVisaKindCode
        lvDdl = CType(FindControl("DDLAcmVisaKind"), DropDownList)
        If Not lvDdl Is Nothing Then
            lvDdl.Enabled = True
        End If

        'acmProdMethodCode
        lvDdl = CType(FindControl("DDLAcmProdMethod"), DropDownList)
        If Not lvDdl Is Nothing Then
            lvDdl.Enabled = True
        End If

        'acmSelfProdFlag
        lvCb = CType(FindControl("CBSelfProdFlag"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.Enabled = True
        End If


        'acpPayHour
        lvTb = CType(FindControl("TBAcpPayHour"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Enabled = True
        End If
        '    acpReturnDate
        lvTb = CType(FindControl("TBAcpReturnDate"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Enabled = True
        End If
        'acpPrePayDate
        lvTb = CType(FindControl("TBAcpPrePayDate"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Enabled = True
        End If


        '2010/2/24 請購科別　以記錄資料為主
        lvDdl = CType(FindControl("DDLRequireDep"), DropDownList)
        If Not lvDdl Is Nothing Then
            lvDdl.Enabled = True
        End If

        '-- 請購人員：    
        lvTb = CType(FindControl("TBRequireUserName"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Enabled = True
        End If
        '-- 顯示需求日期 add 2011-02-17

        lvTb = CType(FindControl("TBAcmRequireDate"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Enabled = True
        End If


        ' Called after all field switches, with the arguments as given.
        DisableGrid1Caption(False, 2)

        '處理行號
        GetCurrentIndex()

    End Sub
    ''' <summary>
    ''' Returns the form to browsing: record actions and printing on, Save and Cancel off, and entry
    ''' fields locked. It mirrors BtnAddStatus but does not call DisableGrid1Caption or
    ''' GetCurrentIndex.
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

        ' In browse mode the mode's own approval box is enabled with AutoPostBack on, so a tick
        ' posts back at once. Only that box's AutoPostBack is set here, and the others keep their
        ' current value, e.g. False after BtnAddStatus.
        If strModFlag = "2" Then
            CBAccPassFlag.Enabled = True
            CBSecrearyFlag.Enabled = False

            CBAccPassFlag.AutoPostBack = True
            CBAcmUnitPassFlag.Enabled = False

            ' In mode "2" the category choice stays visible but locked, so the loaded value shows
            ' and cannot be changed until editing starts again.
            CBCateGrpFlag.Visible = True
            CBCateGrpFlag.Enabled = False
        ElseIf strModFlag = "3" Then
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = True

            CBSecrearyFlag.AutoPostBack = True
            CBAcmUnitPassFlag.Enabled = False
        ElseIf strModFlag = "5" Then '-- 單位主管審核 20080716
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = True

            CBAcmUnitPassFlag.AutoPostBack = True
        Else
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False

        End If

        Dim lvCb As CheckBox

        lvCb = CType(FindControl("CBAllowanceFlag"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.Enabled = False
        End If

        lvCb = CType(FindControl("CBDocFlag"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.Enabled = False
        End If

        lvCb = CType(FindControl("CBSeparateFlag"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.Enabled = False
        End If

        lvCb = CType(FindControl("CBAddVisa"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.Enabled = False
        End If

        ' These fields are set directly rather than through FindControl as in BtnAddStatus, so the
        ' page must contain them.
        TBAcmMarkDate.Enabled = False
        TBAcmMemo.Enabled = False
        TBAcmTopWordNum.Enabled = False
        DDLWorkDep.Enabled = False

        Dim lvDdl As DropDownList
        lvDdl = CType(FindControl("DDLStaffName"), DropDownList)
        If Not lvDdl Is Nothing Then
            lvDdl.Enabled = False
        End If

        Dim lvTb As TextBox
        lvTb = CType(FindControl("TBAcmPayName"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Enabled = False
        End If

        lvDdl = CType(FindControl("DDLSubCat"), DropDownList)
        If Not lvDdl Is Nothing Then
            lvDdl.Enabled = False
        End If

        ' The sort lists are unlocked again so records can be re-sorted and filtered while
        ' browsing.
        DDLSortMonth.Enabled = True
        DDLSortDep.Enabled = True
        DDLSortPassFlag.Enabled = True
        ' The phrase buttons are HTML inputs, so Disabled = True locks them.
        BtnPhrase.Disabled = True

        Dim lvhtmlButton As HtmlControls.HtmlInputButton
        lvhtmlButton = CType(FindControl("BtnTel"), HtmlControls.HtmlInputButton)
        If Not lvhtmlButton Is Nothing Then
            lvhtmlButton.Disabled = True
        End If

        lvTb = CType(FindControl("TBAcmSubMemo"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Enabled = False
        End If

        lvhtmlButton = CType(FindControl("BtnSubPhrase"), HtmlControls.HtmlInputButton)
        If Not lvhtmlButton Is Nothing Then
            lvhtmlButton.Disabled = True
        End If

        TBEmpName.Enabled = False

        ' The search text is unlocked again now that no record is being edited.
        TBSearchSql.Enabled = True


        'E-Payment
        lvCb = CType(FindControl("CBEPayment"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.Enabled = False
        End If

        'AutoBid
        lvCb = CType(FindControl("CBAutoBid"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.Enabled = False
        End If


        'AutoTemp
        lvCb = CType(FindControl("CBAutoTempPay"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.Enabled = False
        End If

        lvCb = CType(FindControl("CBSelfProdFlag"), CheckBox)
        If Not lvCb Is Nothing Then
            lvCb.Enabled = False
        End If

        'acmProdDepCode
        lvDdl = CType(FindControl("DDLAcmProdDepCode"), DropDownList)
        If Not lvDdl Is Nothing Then
            lvDdl.Enabled = False
        End If

        'acmVisaKindCode
        lvDdl = CType(FindControl("DDLAcmVisaKind"), DropDownList)
        If Not lvDdl Is Nothing Then
            lvDdl.Enabled = False
        End If

        'acmProdMethodCode
        lvDdl = CType(FindControl("DDLAcmProdMethod"), DropDownList)
        If Not lvDdl Is Nothing Then
            lvDdl.Enabled = False
        End If

        'acpPayHour
        lvTb = CType(FindControl("TBAcpPayHour"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Enabled = False
        End If

        'acpReturnDate
        lvTb = CType(FindControl("TBAcpReturnDate"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Enabled = False
        End If

        'acpPrePayDate
        lvTb = CType(FindControl("TBAcpPrePayDate"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Enabled = False
        End If

        '2010/2/24 請購科別　以記錄資料為主
        lvDdl = CType(FindControl("DDLRequireDep"), DropDownList)
        If Not lvDdl Is Nothing Then
            lvDdl.Enabled = False
        End If


        lvTb = CType(FindControl("TBRequireUserName"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Enabled = False
        End If

        '-- 顯示需求日期 add 2011-02-17
        lvTb = CType(FindControl("TBAcmRequireDate"), TextBox)
        If Not lvTb Is Nothing Then
            lvTb.Enabled = False
        End If
    End Sub

#End Region

End Class
