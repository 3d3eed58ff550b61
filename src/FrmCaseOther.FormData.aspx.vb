#Region "Import Namespace"
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports AppCtrls

Imports ComponentArt.Web.UI

#End Region
Partial Public Class FrmCaseOther
    Inherits System.Web.UI.Page

#Region "Other Function"
    ''' <summary>
    ''' Parses TBOtherUnitFlag as "key=value" pairs joined by "&amp;", matching keys without regard
    ''' to case and ignoring unknown keys. For example,
    ''' "unitYear=113&amp;unitkey=5,6&amp;unitmoney=1200" sets intUnitYear to 113, strUnitKey to
    ''' "5,6" and dblUnitMoney to 1200. CheckAllInputData relies on strUnitKey set here.
    ''' </summary>
    Private Sub SetOtherUnitData()
        Dim arOtherUnit As String()
        Dim i As Integer

        ' When the field is empty, the three fields keep whatever values they already had.
        If TBOtherUnitFlag.Value <> "" Then
            arOtherUnit = TBOtherUnitFlag.Value.Split("&")
            For i = 0 To UBound(arOtherUnit)
                If LCase(Split(arOtherUnit(i), "=")(0)) = LCase("unitYear") Then
                    ' Only the text between the first and second "=" is taken, so a value that
                    ' itself contains "=" is cut short.
                    intUnitYear = Split(arOtherUnit(i), "=")(1)
                ElseIf LCase(Split(arOtherUnit(i), "=")(0)) = LCase("unitkey") Then
                    strUnitKey = Split(arOtherUnit(i), "=")(1)
                ElseIf LCase(Split(arOtherUnit(i), "=")(0)) = LCase("unitmoney") Then
                    ' Val reads leading digits only, so "1200abc" gives 1200 and non-numeric text
                    ' gives 0. Appending "" keeps Val from receiving Nothing.
                    dblUnitMoney = Val(Split(arOtherUnit(i), "=")(1) & "")
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only the name is passed on to objCtrl2's SetBgtDep; the code argument is not read.
    ''' </summary>
    Private Sub AutoSetBgtDepData(ByVal parWorkDepCode As String, ByVal parWorkDepName As String)
        objCtrl2.SetBgtDep = parWorkDepName '作業單位
    End Sub

    ''' <summary>
    ''' Fills the review date and memo boxes by looking them up with FindControl, so a form without
    ''' either box is skipped without error.
    ''' </summary>
    Private Sub SetPassData(ByVal parPassDate As String, ByVal parPassName As String, ByVal parPassMemo As String, ByVal parPassMoney As String)
        Dim objCtrl As WebControls.TextBox

        objCtrl = FindControl("TBAcmPassDate")
        ' Appending "" turns a Nothing date into an empty string before WDateToCDate converts it
        ' for display.
        If Not objCtrl Is Nothing Then objCtrl.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(parPassDate & "")

        objCtrl = FindControl("TBAcmPassMemo")
        If Not objCtrl Is Nothing Then objCtrl.Text = parPassMemo & ""

    End Sub


    '檢查正式公文刪除，還是可編輯或刪除
    Private Sub ChkActDataInCash()
        Dim strMsg As String

        ' The case year is passed both as the case year and the pay year, with pay number 1,
        ' matching the values SetAllCtrlVariable gives the pay controls. A non-empty return is the
        ' status message.
        strMsg = DB.ActComFun.DAT.ActDataStatus.ChkActDataInCash(intDefYear, objCtrl1.GetAcmNo, intDefYear, 1, strDefUserLevel)

        ' In mod flags "2" and "3" the buttons are left as CheckBtnFun set them. Otherwise a
        ' message locks edit and delete only for levels above 2. For example, level "3" with a
        ' message disables both, while level "2" keeps them. The message is shown in every case.
        If Not (strModFlag = "2" Or strModFlag = "3") Then
            If strMsg <> "" Then
                ' strDefUserLevel must be numeric here, because CDbl raises an error on empty or
                ' non-numeric text.
                If CDbl(strDefUserLevel) > 2 Then
                    BtnEdit.Enabled = False  '若已有自動代辦則不可刪除及修改
                    BtnDelete.Enabled = False  '若已有自動代辦則不可刪除及修改
                End If
            End If
        End If
        LBDataMsg.Text = strMsg
    End Sub


    ''' <summary>
    ''' Copies the form's check boxes and reviewer tool tips into objCtrl1, then hands the case word
    ''' number to objCtrl2, so objCtrl1 must be filled before objCtrl2 reads it.
    ''' </summary>
    Private Sub GetAllSaveData()
        Dim objCtrl As WebControls.CheckBox

        With objCtrl1
            ' Replaces any unit already in strCtrlBgtDepNo, such as strDefDepNo set by
            ' SetAllCtrlVariable, with the unit chosen in objCtrl2.
            .strCtrlBgtDepNo = objCtrl2.GetBgtDep  '作業單位從PayVisa UC 取得
            '審核狀態 & 審核人員
            .strAccPassFlag = IIf(CBAccPassFlag.Checked, "1", "0")
            ' The tool tip holds "user｜date". Requiring the separator past position 0 means a tip
            ' that starts with "｜" is treated as having no reviewer, and both fields are cleared.
            If CBAccPassFlag.ToolTip.IndexOf("｜") > 0 Then
                .strAccPassUser = CBAccPassFlag.ToolTip.Split("｜")(0) '審核人員
                .strAccPassDate = CBAccPassFlag.ToolTip.Split("｜")(1) '審核日期
            Else
                .strAccPassUser = ""
                .strAccPassDate = ""
            End If


            ' Each optional check box found by FindControl saves "1" when checked. A missing
            ' control saves "0", the same as unchecked.
            objCtrl = FindControl("CBDocFlag")
            If Not objCtrl Is Nothing Then
                If objCtrl.Checked Then
                    .strCtrlDocFlag = "1"
                Else
                    .strCtrlDocFlag = "0"
                End If
            Else
                .strCtrlDocFlag = "0"
            End If


            objCtrl = FindControl("CBAllowanceFlag")
            If Not objCtrl Is Nothing Then
                If objCtrl.Checked Then
                    .strCtrlAllowanceFlag = "1"
                Else
                    .strCtrlAllowanceFlag = "0"
                End If
            Else
                .strCtrlAllowanceFlag = "0"
            End If

            objCtrl = FindControl("CBSeparateFlag")
            If Not objCtrl Is Nothing Then
                If objCtrl.Checked Then
                    .strCtrlSeparateFlag = "1"
                Else
                    .strCtrlSeparateFlag = "0"
                End If
            Else
                .strCtrlSeparateFlag = "0"
            End If


            ' CBAcmUnitPassFlag is referenced directly rather than through FindControl, so it must
            ' exist on every form using this class.
            .strUnitPassFlag = IIf(CBAcmUnitPassFlag.Checked, "1", "0")
            objCtrl = FindControl("CBEPayment")             '等值付款；在案件、人員、加班費時，用來判斷是否為等值付款
            If Not objCtrl Is Nothing Then
                If objCtrl.Checked Then
                    .strCtrlEtcPayment = "1"
                Else
                    .strCtrlEtcPayment = "0"
                End If
            Else
                .strCtrlEtcPayment = "0"
            End If

            objCtrl = FindControl("CBAutoTempPay")             '自動計算代收付
            If Not objCtrl Is Nothing Then
                If objCtrl.Checked Then
                    .strCtrlAutoPrePayFlag = "1"
                Else
                    .strCtrlAutoPrePayFlag = "0"
                End If
            Else
                .strCtrlAutoPrePayFlag = "0"
            End If

            If CBAcmUnitPassFlag.ToolTip.IndexOf("｜") > 0 Then
                '單位審核人員
                .strUnitPassUser = CBAcmUnitPassFlag.ToolTip.Split("｜")(0) '審核人員 
                .strUnitPassDate = CBAcmUnitPassFlag.ToolTip.Split("｜")(1) '審核日期
            Else
                .strUnitPassUser = ""
                .strUnitPassDate = ""
            End If
        End With

        With objCtrl2
            .intCtrlAcmWordNum = objCtrl1.GetAcmWordNum   '案件編號
        End With
    End Sub


    ''' <summary>
    ''' Pushes the page's year, month, case number, mode and user fields into objCtrl1 through
    ''' objCtrl9. With parStatus "add" it calls AddData on each control, objCtrl1 first. With "edit"
    ''' it calls EditData on each. Any other value, including the default Nothing, only configures
    ''' the controls.
    ''' </summary>
    Private Sub SetAllCtrlVariable(Optional ByVal parStatus As String = Nothing, Optional ByVal parPageStatus As Integer = 1)
        Dim intAcmNo As Integer
        Dim objCtrl As WebControls.CheckBox

        With objCtrl1
            .strWorkStatus = ViewState("strWorkStatus")
            .intCtrlDefYear = intDefYear
            .intCtrlDefMonth = intDefMonth
            ' In add mode the previous case number is 0. Otherwise it is cell 2 of the selected
            ' grid row, or 0 when the selection is outside the current items.
            If ViewState("strWorkStatus") = "add" Then
                objCtrl1.intCtrlAcmNoPrv = 0  '前一筆公文文號
            Else
                If (DataGrid1.SelectedIndex < DataGrid1.Items.Count) AndAlso (DataGrid1.SelectedIndex >= 0) Then
                    ' Cell 2 text is converted implicitly to an integer, so the grid must put a
                    ' numeric case number in that column.
                    .intCtrlAcmNoPrv = DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text  '前一筆公文文號
                Else
                    .intCtrlAcmNoPrv = 0 '前一筆公文文號
                End If
            End If
            .strCtrlAcmKidNum = strDefKidNum
            .strCtrlModFlag = strModFlag

            .strCtrlBgtDepNo = strDefDepNo                       '人員所屬預算單位
            .strCtrlDefUserNo = strDefUserNo                     '人員人員統一編號，新增時為登入者人員統一編號，修改時為案件人員統一編號
            .strCtrlDefUserName = strDefUserName                 '人員人員姓名，新增時為登入者人員統一姓名，修改時為案件人員姓名
            .strCtrlTeamNo = strDefTeamNo                        '人員組別，新增時為登入者組別，修改時為案件組別
            .strCtrlLoginUserNo = strLoginUserNo                 '登入者人員統一編號
            .strCtrlLoginUserName = strLoginUserName             '登入者人員姓名
            .strCtrlLoginDepNo = strLoginDepNo                   '登入者所屬單位
            .strCtrlCateGrpFlag = strCateGrpFlag                 '類別組合共用

            objCtrl = FindControl("CBAutoTempPay")
            If Not objCtrl Is Nothing Then
                .strCtrlAutoPrePayFlag = IIf(objCtrl.Checked, "1", "0") '自動計算代收付
            End If
            ' The flag is only ever set to shown. When strShowPassFlag is not "1", the control
            ' keeps its previous value.
            If strShowPassFlag = "1" Then
                .strShowByPassFlag = "display:block"     '是否現實投資執行中動態紀錄(TRUE=顯示)
            End If
            .strCtrlEnableMarkDate = strEnableMarkDate       '可編輯各項文件送出日及核銷專用公文辦理日
            .strCtrlEnableWorkUserName = strEnableWorkUserName
            .strDefUserLevel = strDefUserLevel  '人員構組在set功能中，ASCX只能get

        End With

        ' In add mode this is objCtrl1's number before AddData runs. The add branch below reads it
        ' again after AddData.
        If ViewState("strWorkStatus") = "add" Then
            intAcmNo = objCtrl1.GetAcmNo
        Else
            If (DataGrid1.SelectedIndex < DataGrid1.Items.Count) AndAlso (DataGrid1.SelectedIndex >= 0) Then
                intAcmNo = DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text  '前一筆公文文號
            Else
                intAcmNo = 0
            End If
        End If

        ' The same case number goes to both SetDefAcmNo and SetDefAcmNoPrv. The pay year is the
        ' case year and the pay number is fixed at 1.
        With objCtrl2
            .SetWorkStatus = ViewState("strWorkStatus")
            .SetDefYear = intDefYear
            .SetDefMonth = intDefMonth
            .SetDefAcmNo = intAcmNo
            .SetDefAcmNoPrv = intAcmNo
            .strCtrlAcmKidNum = strDefKidNum
            .strCtrlModFlag = strModFlag
            .strCtrlBgtDepNo = strDefDepNo
            .SetDefPayYear = intDefYear
            .SetDefPayNo = 1
            .strCtrlUserLevel = strDefUserLevel
            objCtrl = FindControl("CBAutoTempPay")
            If Not objCtrl Is Nothing Then
                .strCtrlAcutoPrePayFlag = IIf(objCtrl.Checked, "1", "0") '自動計算代收付
            End If
            .strCtrlDefAcvPrePayFlag = strDefAcvPrePayFlag
            If strShowPassFlag = "1" Then
                .strShowByPassFlag = "1"   '是否現實投資執行中動態紀錄
            End If
            .strShowFundAccDetailNo = strShowFundAccDetailNo '收支科目階層(1或2)
        End With

        ' objCtrl3 to objCtrl9 may be Nothing, so each one is configured only when present.
        ' objCtrl1 and objCtrl2 are used without a check.
        If Not objCtrl3 Is Nothing Then
            With objCtrl3
                .SetWorkStatus = ViewState("strWorkStatus")
                .SetDefAcmNo = intAcmNo
                .strCtrlModFlag = strModFlag
                .SetDefYear = intDefYear
            End With
        End If

        If Not objCtrl4 Is Nothing Then
            With objCtrl4
                .SetWorkStatus = ViewState("strWorkStatus")
                .SetDefYear = intDefYear
                .SetDefMonth = intDefMonth
                .SetDefAcmNo = intAcmNo
                .SetDefPayNo = 1
                .SetDefPayYear = intDefYear
            End With
        End If

        If Not objCtrl5 Is Nothing Then
            With objCtrl5
                .strWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = intAcmNo
                .intCtrlAcpPayYear = intDefYear
                .intCtrlAcpPayNo = 1
                .intCtrlAcmNo1 = 0
            End With
        End If

        If Not objCtrl6 Is Nothing Then
            With objCtrl6
                .strWorkStatus = ViewState("strWorkStatus")
                .strCtrlModFlag = strModFlag
                .intCtrlDefYear = intDefYear
                .intCtrlAcmNo = intAcmNo
                .intCtrlAcpPayYear = intDefYear
                .intCtrlAcpPayNo = 1
                .intCtrlDefMonth = intDefMonth
                .intCtrlAcmNo1 = 0
            End With
        End If

        If Not objCtrl7 Is Nothing Then
            With objCtrl7
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = intAcmNo
                .intCtrlAcmNo1 = 0
            End With
        End If

        If Not objCtrl8 Is Nothing Then
            With objCtrl8
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Val(intAcmNo)
                .intCtrlAcmNo1 = 0
                .intCtrlAcmNo2 = 0
            End With
        End If

        If Not objCtrl9 Is Nothing Then
            With objCtrl9
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = intAcmNo
                .intCtrlAcmNo1 = 0
                .intCtrlAcpPayYear = intDefYear
                .intCtrlAcpPayNo = 1
                .intCtrlAcpPayNo1 = 0
                .strCtrlMenuCode = strMenuID
                .strCtrlAtkCode = strAtkCodeForTmpPay '自動計算代收付
            End With
        End If

        ' objCtrl1.AddData runs first so that GetAcmNo returns the number it stored. That number
        ' is then written into each dependent control before its own AddData. For example, if
        ' objCtrl1 stores 57, objCtrl2 to objCtrl9 all save under 57.
        If parStatus = "add" Then
            If Not objCtrl1 Is Nothing Then
                With objCtrl1
                    .AddData()
                End With
            End If

            intAcmNo = objCtrl1.GetAcmNo
            If Not objCtrl2 Is Nothing Then
                With objCtrl2
                    .SetDefAcmNo = intAcmNo
                    .AddData()
                End With
            End If

            If Not objCtrl3 Is Nothing Then
                With objCtrl3
                    .SetDefAcmNo = intAcmNo
                    .AddData()
                End With
            End If

            If Not objCtrl4 Is Nothing Then
                With objCtrl4
                    .SetDefAcmNo = intAcmNo
                    .AddData()
                End With
            End If

            If Not objCtrl5 Is Nothing Then
                With objCtrl5
                    .intCtrlAcmNo = intAcmNo
                    .AddData()
                End With
            End If

            If Not objCtrl6 Is Nothing Then
                With objCtrl6
                    .intCtrlAcmNo = intAcmNo
                    .AddData()
                End With
            End If


            If Not objCtrl7 Is Nothing Then
                With objCtrl7
                    .intCtrlAcmNo = intAcmNo
                    .AddData()
                End With
            End If

            If Not objCtrl8 Is Nothing Then
                With objCtrl8
                    .intCtrlAcmNo = intAcmNo
                    .AddData()
                End With
            End If

            If Not objCtrl9 Is Nothing Then
                With objCtrl9
                    .intCtrlAcmNo = intAcmNo
                    ' objCtrl9's pay number and year are set again here, just before AddData.
                    .intCtrlAcpPayNo = 1 '第1筆
                    .intCtrlAcmYear = intDefYear
                    .AddData()
                End With
            End If

        ElseIf parStatus = "edit" Then
            ' Edit calls each control's EditData with the values set above. objCtrl1 and objCtrl2
            ' are called without a Nothing check.
            objCtrl1.EditData()
            objCtrl2.EditData()
            If Not objCtrl3 Is Nothing Then
                objCtrl3.EditData()
            End If
            If Not objCtrl4 Is Nothing Then
                objCtrl4.EditData()
            End If
            If Not objCtrl5 Is Nothing Then
                objCtrl5.EditData()
            End If
            If Not objCtrl6 Is Nothing Then
                objCtrl6.EditData()
            End If
            If Not objCtrl7 Is Nothing Then
                objCtrl7.EditData()
            End If
            If Not objCtrl8 Is Nothing Then
                objCtrl8.EditData()
            End If
            If Not objCtrl9 Is Nothing Then
                objCtrl9.EditData()
            End If
        End If

    End Sub
#End Region

#Region "Base Function"

    '檢查目前焦點的index值，超出範圍時移至有效的位置
    Private Sub CheckGrid1IndexValide()
        ' Keeps the selection inside the current items. With 5 items, index 7 becomes 4 and index
        ' -1 becomes 0.
        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0
        End If
    End Sub

    Private Sub CheckBtnFun()
        ' Levels 2 and below get add, edit and delete. An empty level skips CDbl and falls through
        ' to the mod-flag rules.
        If strDefUserLevel <> "" AndAlso CDbl(strDefUserLevel) <= 2.0 Then        'SELECT * FROM sysCode WHERE codeKind='UsrAut'
            BtnAdd.Enabled = True
            BtnEdit.Enabled = True
            BtnDelete.Enabled = True
        Else
            ' Flag "2" always allows edit and delete. Flags "3" and "5" lock them once
            ' CBAccPassFlag is checked, and "5" also locks the unit pass box. Any other flag locks
            ' them if any of the three review boxes is checked.
            Select Case strModFlag
                Case "2"      '追加經費
                    BtnEdit.Enabled = True
                    BtnDelete.Enabled = True
                Case "3"      '修改公文
                    If CBAccPassFlag.Checked = True Then
                        BtnEdit.Enabled = False
                        BtnDelete.Enabled = False
                        CBSecrearyFlag.Enabled = False
                    Else
                        BtnEdit.Enabled = True
                        BtnDelete.Enabled = True
                    End If
                Case "5"      ' 核銷公文 
                    If CBAccPassFlag.Checked = True Then
                        CBAcmUnitPassFlag.Enabled = False
                        BtnEdit.Enabled = False
                        BtnDelete.Enabled = False
                    Else
                        CBAcmUnitPassFlag.Enabled = True
                        BtnEdit.Enabled = True
                        BtnDelete.Enabled = True
                    End If
                Case Else
                    If (CBAccPassFlag.Checked = True Or CBSecrearyFlag.Checked = True) Or CBAcmUnitPassFlag.Checked = True Then
                        BtnEdit.Enabled = False
                        BtnDelete.Enabled = False
                    Else
                        BtnEdit.Enabled = True
                        BtnDelete.Enabled = True
                    End If
            End Select
        End If

        ' These last two checks run after the level rules, so they also lock edit and delete for
        ' levels 2 and below.
        With DataGrid1
            If (.SelectedIndex >= 0) And (.SelectedIndex < .Items.Count) Then
                ' Val gives 0 for empty or non-numeric text, so only a positive number in cell 10
                ' locks the row.
                If Val(.Items(.SelectedIndex).Cells(10).Text) > 0 Then           '計畫編號 acmNoParent
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                End If
            End If
        End With

        ' Runs last so that an empty grid overrides every earlier enable.
        If DataGrid1.Items.Count = 0 Then
            '無資料
            BtnEdit.Enabled = False
            BtnDelete.Enabled = False
        End If
    End Sub

#End Region

#Region "Select Last Data"
    Private Sub LoadDDLData()

    End Sub

    '讀取目前資料
    Private Sub GetCurrentData(Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim CurrentData As DataTable
        ' Fetches the case year's rows for the current kind, narrowed by case number or word
        ' number and the given where and order text. The many -1, 0 and Nothing arguments leave
        ' the other filters unset.
        CurrentData = DB.BaseSql.DAT.BaseAct.GetAllVisaDT(intDefYear, parAcmNo, -1, -1, -1, -1, -1, -1, strDefKidNum, 0, parAcmWordNum, -1, 0, 0, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, 0, 0, Nothing, parWhereTxt, parOrderTxt, 0, Nothing, Nothing, Nothing)
        With CurrentData
            ' Only the first row is shown. With no rows the form keeps its current contents.
            If .Rows.Count > 0 Then
                ShowGridSelectData(.Rows(0))
            End If
            .Dispose()
        End With
    End Sub

    '移至指定資料，因為有分頁所以找出所在頁數、位置
    Private Sub MoveToCurrentData(Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        ' Loads the full filtered list, not one page, so it can find the target row's absolute
        ' position. It then sets the page and in-page selection, binds the grid and shows that
        ' row.
        Dim IDX As Integer
        Dim CurrentData As New DataTable

        ' A flag of 0 passes DDLSortDep as the work unit filter; any other value passes it as the
        ' budget unit filter. The flag must be numeric for CDbl.
        If CDbl(strLoadSortDepFlag) = 0 Then
            CurrentData = LoadGrid1Data(-1, Nothing, 0, 0, DDLSortDep.SelectedValue, Nothing, Nothing, FrmSearch.FindWhere(TBFindSql.Value), TBOrderTxt.Value)
        Else
            CurrentData = LoadGrid1Data(-1, Nothing, 0, 0, Nothing, DDLSortDep.SelectedValue, Nothing, FrmSearch.FindWhere(TBFindSql.Value), TBOrderTxt.Value)
        End If

        With CurrentData
            If .Rows.Count > 0 Then
                For IDX = 0 To .Rows.Count - 1
                    ' A positive case number takes precedence, and the word number is matched only
                    ' when no case number is given. The row must match both the case year and the
                    ' number.
                    If parAcmNo > 0 Then
                        '卷號.卷案序號
                        If (.Rows(IDX)("acmYear") = intDefYear) And (.Rows(IDX)("acmNo") = parAcmNo) Then
                            DataGrid1.DataSource = CurrentData
                            '因為目前有分頁所以selectedindex應該為該頁的第幾筆
                            DataGrid1.SelectedIndex = IDX Mod DataGrid1.PageSize
                            '目前是第幾頁(從 0 開始)
                            DataGrid1.CurrentPageIndex = IDX \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            '通常會指定移到某筆資料為新增時，新增成功後
                            ShowGridSelectData(.Rows(IDX))
                            ' Exit For skips the not-found message below, which only shows when
                            ' the last row is reached without a match, including when neither key
                            ' was given.
                            Exit For
                        End If
                    ElseIf parAcmWordNum <> Nothing Then
                        If .Rows(IDX)("acmWordNum") = parAcmWordNum Then
                            DataGrid1.DataSource = CurrentData
                            DataGrid1.SelectedIndex = IDX Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = IDX \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            '通常會指定移到某筆資料為新增時，新增成功後
                            ShowGridSelectData(.Rows(IDX))
                            Exit For
                        End If
                    End If
                    '全部搜尋過還沒找到資料
                    If IDX = .Rows.Count - 1 Then ToolsFun.WebMsgFun.Show("來源資料被過濾，無法移到該筆資料。")
                Next
            End If
            .Dispose()
        End With
    End Sub

#End Region

End Class
