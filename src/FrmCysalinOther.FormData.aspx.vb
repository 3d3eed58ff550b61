Imports System.Data.SqlClient
Imports Sys.BusinessLayer.Info

Partial Public Class FrmCysalinOther
    Inherits System.Web.UI.Page

#Region "自己寫的程式區"

#Region "checkdata"

    Private Sub ChkActDataInCash()
        Dim strTmp As String
        strTmp = DB.ActComFun.DAT.ActDataStatus.ChkActDataInCash(intDefYear, objCtrl1.GetAcmNo, intDefYear, 1, CInt(strDefUserLevel))

        ' A status message locks Edit and Delete only outside modes "2" and "3", and only for
        ' levels above 2. For example, mode "1", level "3" and a non-empty message disable both
        ' buttons, while level "2" leaves them as they were. The message itself is shown in every
        ' case, even when the buttons stay enabled.
        If strModFlag <> "2" AndAlso strModFlag <> "3" Then
            If strTmp <> "" Then
                If CDbl(strDefUserLevel) > 2 Then
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                End If
            End If
        End If
        LBDataMsg.Text = strTmp
    End Sub

#End Region

#Region "set variable"

    Private Sub GetAllSaveData()
        ' Copies the form's checkbox states into objCtrl1 as "1"/"0" strings before a save, then
        ' hands objCtrl1's word number to objCtrl2. The optional checkboxes are looked up by
        ' FindControl and fall back to "0" when the page has no such control, so the same code
        ' serves layouts with or without them.
        Dim objTmp As System.Web.UI.WebControls.CheckBox

        With objCtrl1
            .strCtrlBgtDepNo = objCtrl2.GetBgtDep
            .strAccPassFlag = CStr(IIf(CBAccPassFlag.Checked = True, "1", "0")) '覆核
            ' The tooltip carries reviewer and date joined by a full-width bar "｜", so "X｜Y" gives
            ' user "X" and date "Y". IndexOf > 0 means a tooltip that starts with the bar, or has
            ' none, clears both. Any parts after the second are ignored.
            If CBAccPassFlag.ToolTip.IndexOf("｜") > 0 Then
                .strAccPassUser = CBAccPassFlag.ToolTip.Split("｜"c)(0)
                .strAccPassDate = CBAccPassFlag.ToolTip.Split("｜"c)(1)
            Else
                .strAccPassUser = ""
                .strAccPassDate = ""
            End If

            ' A missing control and an unchecked one give the same "0", so saved data cannot tell
            ' the two apart.
            objTmp = CType(FindControl("CBDocFlag"), System.Web.UI.WebControls.CheckBox)
            If objTmp IsNot Nothing Then
                If objTmp.Checked Then
                    .strCtrlDocFlag = "1"
                Else
                    .strCtrlDocFlag = "0"
                End If
            Else
                .strCtrlDocFlag = "0"
            End If

            objTmp = CType(FindControl("CBAllowanceFlag"), System.Web.UI.WebControls.CheckBox)
            If objTmp IsNot Nothing Then
                If objTmp.Checked Then
                    .strCtrlAllowanceFlag = "1"
                Else
                    .strCtrlAllowanceFlag = "0"
                End If
            Else
                .strCtrlAllowanceFlag = "0"
            End If

            objTmp = CType(FindControl("CBSeparateFlag"), System.Web.UI.WebControls.CheckBox)
            If objTmp IsNot Nothing Then
                If objTmp.Checked Then
                    .strCtrlSeparateFlag = "1"
                Else
                    .strCtrlSeparateFlag = "0"
                End If
            Else
                .strCtrlSeparateFlag = "0"
            End If

            .strUnitPassFlag = CStr(IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"))  '單位審核
            objTmp = CType(FindControl("CBEPayment"), System.Web.UI.WebControls.CheckBox)
            If objTmp IsNot Nothing Then
                If objTmp.Checked Then
                    .strCtrlEtcPayment = "1"
                Else
                    .strCtrlEtcPayment = "0"
                End If
            Else
                .strCtrlEtcPayment = "0"
            End If

            objTmp = CType(FindControl("CBAutoTempPay"), System.Web.UI.WebControls.CheckBox)
            If objTmp IsNot Nothing Then
                If objTmp.Checked Then
                    .strCtrlAutoPrePayFlag = "1"
                Else
                    .strCtrlAutoPrePayFlag = "0"
                End If
            Else
                .strCtrlAutoPrePayFlag = "0"
            End If

            ' Parses the unit-review tooltip by the same "user｜date" rule used for the accounting
            ' review above.
            If CBAcmUnitPassFlag.ToolTip.IndexOf("｜") > 0 Then
                .strUnitPassUser = CBAcmUnitPassFlag.ToolTip.Split("｜"c)(0)
                .strUnitPassDate = CBAcmUnitPassFlag.ToolTip.Split("｜"c)(1)
            Else
                .strUnitPassUser = ""
                .strUnitPassDate = ""
            End If
        End With

        With objCtrl2
            ' Read back after objCtrl1's fields are set, so that objCtrl2 works under the same
            ' word number.
            .intCtrlAcmWordNum = objCtrl1.GetAcmWordNum
        End With
    End Sub

    Private Sub SetAllCtrlVariable(Optional ByVal parStatus As String = Nothing, Optional ByVal parPageStatus As Integer = 1)
        Dim intTmpAcmNo As Integer
        Dim objTmp As System.Web.UI.WebControls.CheckBox

        ' Pushes the page state into objCtrl1 to objCtrl9: work status from ViewState, default
        ' year and month, user and department settings, and the selected case number. Then, when
        ' parStatus is "add" or "edit", each control adds or edits its own data. objCtrl3 to
        ' objCtrl9 are checked for Nothing; objCtrl1 and objCtrl2 are used directly.
        With objCtrl1
            .strWorkStatus = ViewState("strWorkStatus")
            .intCtrlDefYear = intDefYear
            .intCtrlDefMonth = intDefMonth

            ' Add mode has no previous case, so the previous number is 0. Otherwise it comes from
            ' the third cell (index 2) of the selected grid row. An out-of-range selection, such
            ' as -1 or one equal to Items.Count, also gives 0 instead of throwing.
            If ViewState("strWorkStatus") = "add" Then
                objCtrl1.intCtrlAcmNoPrv = 0
            Else
                If DataGrid1.SelectedIndex >= DataGrid1.Items.Count OrElse DataGrid1.SelectedIndex < 0 Then
                    .intCtrlAcmNoPrv = 0
                Else
                    ' The cell text is converted implicitly to Integer, so non-numeric text here
                    ' would throw.
                    .intCtrlAcmNoPrv = DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text
                End If
            End If

            .strCtrlAcmKidNum = strDefKidNum
            .strCtrlModFlag = strModFlag
            .strCtrlBgtDepNo = strDefDepNo

            .strCtrlDefUserNo = strDefUserNo
            .strCtrlDefUserName = strDefUserName
            .strCtrlTeamNo = strDefTeamNo
            .strCtrlLoginUserNo = strLoginUserNo
            .strCtrlLoginUserName = strDefUserName
            .strCtrlLoginDepNo = strLoginDepNo
            .strCtrlCateGrpFlag = strCateGrpFlag

            'ACTSET - 進度管理
            objTmp = CType(FindControl("CBAutoTempPay"), System.Web.UI.WebControls.CheckBox)
            ' The flag is only overwritten when the checkbox exists; otherwise objCtrl1 keeps its
            ' earlier value.
            If objTmp IsNot Nothing Then
                .strCtrlAutoPrePayFlag = IIf(objTmp.Checked = True, "1", "0")
            End If
            ' When strShowPassFlag is not "1", the property is left untouched rather than cleared.
            If strShowPassFlag = "1" Then
                .strShowByPassFlag = "display:block"
            End If
            .strCtrlEnableMarkDate = strEnableMarkDate
            .strCtrlEnableWorkUserName = strEnableWorkUserName
            .strDefUserLevel = strDefUserLevel
        End With

        ' This intTmpAcmNo is the case number handed to every control below. It comes from
        ' objCtrl1 in add mode and from the selected row otherwise, with the same bounds rule as
        ' above.
        If ViewState("strWorkStatus") = "add" Then
            intTmpAcmNo = objCtrl1.GetAcmNo
        Else
            If DataGrid1.SelectedIndex >= DataGrid1.Items.Count OrElse DataGrid1.SelectedIndex < 0 Then
                intTmpAcmNo = 0
            Else
                intTmpAcmNo = DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text
            End If
        End If

        With objCtrl2
            .SetWorkStatus = ViewState("strWorkStatus")
            .SetDefYear = intDefYear
            .SetDefMonth = intDefMonth
            .SetDefAcmNo = intTmpAcmNo
            ' objCtrl2 gets the same number as both the current and the previous case number.
            .SetDefAcmNoPrv = intTmpAcmNo

            .strCtrlAcmKidNum = strDefKidNum
            .strCtrlModFlag = strModFlag
            .strCtrlBgtDepNo = strDefDepNo

            ' The pay year follows the case year and the pay number is fixed at 1, matching
            ' ChkActDataInCash, ChkAccSatatus and UpdateDeleteData.
            .SetDefPayYear = intDefYear '用 acmYear 代
            .SetDefPayNo = 1

            .strCtrlUserLevel = CInt(strDefUserLevel) '使用者等級
            objTmp = CType(FindControl("CBAutoTempPay"), System.Web.UI.WebControls.CheckBox)
            If objTmp IsNot Nothing Then
                .strCtrlAcutoPrePayFlag = IIf(objTmp.Checked = True, "1", "0")
            End If
            .strCtrlDefAcvPrePayFlag = strDefAcvPrePayFlag
            If strShowPassFlag = "1" Then
                .strShowByPassFlag = "1"
            End If
            .strShowFundAccDetailNo = strShowFundAccDetailNo
        End With

        If Not objCtrl3 Is Nothing Then
            With objCtrl3
                .SetWorkStatus = ViewState("strWorkStatus")
                .SetDefAcmNo = intTmpAcmNo
                .strCtrlModFlag = strModFlag
                .SetDefYear = intDefYear
            End With
        End If

        If Not objCtrl4 Is Nothing Then
            With objCtrl4
                .SetWorkStatus = ViewState("strWorkStatus")
                .SetDefYear = intDefYear
                .SetDefMonth = intDefMonth
                .SetDefAcmNo = intTmpAcmNo
                .SetDefPayNo = 1
                .SetDefPayYear = intDefYear
            End With
        End If

        If Not objCtrl5 Is Nothing Then
            With objCtrl5
                .strWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = intTmpAcmNo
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
                .intCtrlAcmNo = intTmpAcmNo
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
                .intCtrlAcmNo = intTmpAcmNo
                .intCtrlAcmNo1 = 0
            End With
        End If

        If Not objCtrl8 Is Nothing Then
            With objCtrl8
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                ' Val returns a Double, which is narrowed back to the integer property.
                .intCtrlAcmNo = Val(intTmpAcmNo)
                .intCtrlAcmNo1 = 0
                .intCtrlAcmNo2 = 0
            End With
        End If

        If Not objCtrl9 Is Nothing Then
            With objCtrl9
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear

                .intCtrlAcmNo = intTmpAcmNo
                .intCtrlAcmNo1 = 0

                .intCtrlAcpPayYear = intDefYear
                .intCtrlAcpPayNo = 1
                .intCtrlAcpPayNo1 = 0

                .strCtrlMenuCode = strMenuID
                .strCtrlAtkCode = strAtkCodeForTmpPay

            End With
        End If

        ''新增時 自動帶入資料

        If parStatus = "add" Then
            ' objCtrl1 adds first, and the case number is read again afterwards. Every other
            ' control is therefore given the number objCtrl1 reports after its own add, which
            ' means the order of these calls matters.
            If Not objCtrl1 Is Nothing Then
                With objCtrl1
                    .AddData()
                End With
            End If
            intTmpAcmNo = objCtrl1.GetAcmNo

            If Not objCtrl2 Is Nothing Then
                With objCtrl2
                    .SetDefAcmNo = intTmpAcmNo
                    .AddData()
                End With
            End If
            If Not objCtrl3 Is Nothing Then
                With objCtrl3
                    .SetDefAcmNo = intTmpAcmNo
                    .AddData()
                End With
            End If

            If Not objCtrl4 Is Nothing Then
                With objCtrl4
                    .SetDefAcmNo = intTmpAcmNo
                    .AddData()
                End With
            End If
            If Not objCtrl5 Is Nothing Then
                With objCtrl5
                    .intCtrlAcmNo = intTmpAcmNo
                    .AddData()
                End With
            End If
            If Not objCtrl6 Is Nothing Then
                With objCtrl6
                    .intCtrlAcmNo = intTmpAcmNo
                    .AddData()
                End With
            End If


            If Not objCtrl7 Is Nothing Then
                With objCtrl7
                    .intCtrlAcmNo = intTmpAcmNo
                    .AddData()
                End With
            End If
            If Not objCtrl8 Is Nothing Then
                With objCtrl8
                    .intCtrlAcmNo = intTmpAcmNo
                    .AddData()
                End With
            End If
            If Not objCtrl9 Is Nothing Then
                With objCtrl9
                    .intCtrlAcmNo = intTmpAcmNo
                    ' objCtrl9's pay number and year are set again just before its add, to the
                    ' same values given earlier.
                    .intCtrlAcpPayNo = 1
                    .intCtrlAcmYear = intDefYear
                    .AddData()
                End With
            End If
        ElseIf parStatus = "edit" Then
            ' Editing keeps the selected case's number, so unlike the add branch no number is
            ' re-read between calls.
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

#Region "set button"

    Private Sub CheckGrid1IndexValide()
        ' Clamps the selection into the range 0 to Count-1. With 5 rows, an index of 7 becomes 4
        ' and -1 becomes 0.
        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0
        End If
    End Sub

    Private Sub CheckBtnFun()

        ' Levels 2 and below get all three buttons. An empty level string skips CDbl and falls
        ' through to the mode rules. Both checks after the Select only ever disable buttons, so
        ' they override whatever is set here.
        If strDefUserLevel <> "" AndAlso CDbl(strDefUserLevel) <= 2 Then
            BtnAdd.Enabled = True
            BtnEdit.Enabled = True
            BtnDelete.Enabled = True
        Else
            Select Case strModFlag
                Case "2"
                    BtnEdit.Enabled = True
                    BtnDelete.Enabled = True

                Case "3"
                    ' Mode "3" locks on accounting review alone and also disables CBSecrearyFlag.
                    ' Mode "5" disables CBAcmUnitPassFlag instead. In both modes, an unchecked
                    ' review leaves those checkboxes as they were.
                    If CBAccPassFlag.Checked = True Then
                        BtnEdit.Enabled = False
                        BtnDelete.Enabled = False
                        CBSecrearyFlag.Enabled = False
                    Else
                        BtnEdit.Enabled = True
                        BtnDelete.Enabled = True
                    End If

                Case "5"
                    If CBAccPassFlag.Checked = True Then
                        BtnEdit.Enabled = False
                        BtnDelete.Enabled = False
                        CBAcmUnitPassFlag.Enabled = False
                    Else
                        BtnEdit.Enabled = True
                        BtnDelete.Enabled = True
                    End If

                Case Else
                    ' In the remaining modes, either review being checked locks editing and
                    ' deleting.
                    If CBAccPassFlag.Checked OrElse CBAcmUnitPassFlag.Checked Then
                        BtnEdit.Enabled = False
                        BtnDelete.Enabled = False
                    Else
                        BtnEdit.Enabled = True
                        BtnDelete.Enabled = True
                    End If
            End Select
        End If

        ' A case whose payment lines belong to an earlier case (acmNoParent, cell 10) stays locked,
        ' whatever the level or mode enabled above.
        With DataGrid1
            If .SelectedIndex >= 0 And .SelectedIndex < .Items.Count Then
                ' Val turns empty or non-numeric text into 0, so such rows are not locked by this
                ' rule.
                If Val(.Items(.SelectedIndex).Cells(10).Text) > 0 Then
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                End If
            End If
        End With

        ' With an empty grid there is nothing to edit or delete, whatever was decided above.
        If DataGrid1.Items.Count = 0 Then
            BtnEdit.Enabled = False
            BtnDelete.Enabled = False
        End If
    End Sub

#End Region


#Region "load ddl data"
    Private Sub LoadDDLData()

    End Sub

#End Region

    Private Sub GetCurrentData(Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcmWordNum As String = Nothing, _
                               Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)

        Dim dtTmp As DataTable

        ' Loads the case rows for the default year and kind, narrowed by case number or word
        ' number and by the optional where and order text. Only the first row is shown, and
        ' nothing happens when no rows come back. Unlike MoveToCurrentData, this method leaves the
        ' grid's page and selection alone.
        dtTmp = DB.BaseSql.DAT.BaseAct.GetAllVisaDT(intDefYear, parAcmNo, -1, -1, -1, -1, -1, -1, strDefKidNum, 0, parAcmWordNum, -1, _
                                                    0, 0, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
                                                    0, Nothing, 0, 0, Nothing, parWhereTxt, parOrderTxt, 0, Nothing, Nothing, Nothing)


        With dtTmp
            If .Rows.Count > 0 Then
                ShowGridSelectData(.Rows(0))
            End If
            ' Disposed as soon as the first row has been shown, so ShowGridSelectData must be
            ' finished with the row by this point.
            .Dispose()
        End With
        dtTmp = Nothing
    End Sub

    Private Sub MoveToCurrentData(Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcmWordNum As String = Nothing, _
                                  Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim dt As New DataTable
        Dim intI As Integer
        ' Reloads the list with the user's current department, search and order filters, so the
        ' target's position matches what the grid shows. A flag of 0 passes the department as the
        ' work unit; any other value passes it as the budget unit.
        If strLoadSortDepFlag = 0 Then
            dt = LoadGrid1Data(-1, Nothing, 0, 0, DDLSortDep.SelectedValue, Nothing, Nothing, FrmSearch.FindWhere(TBFindSql.Value), TBOrderTxt.Value)
        Else
            dt = LoadGrid1Data(-1, Nothing, 0, 0, Nothing, DDLSortDep.SelectedValue, Nothing, FrmSearch.FindWhere(TBFindSql.Value), TBOrderTxt.Value)
        End If

        With dt
            If .Rows.Count > 0 Then
                For intI = 0 To .Rows.Count - 1
                    ' The case number takes priority; the word number is only tried when parAcmNo
                    ' is 0 or less.
                    If parAcmNo > 0 Then
                        If .Rows(intI)("acmYear") = intDefYear And .Rows(intI)("acmNo") = parAcmNo Then
                            DataGrid1.DataSource = dt
                            ' Maps a row index to a page and a row within that page. With PageSize
                            ' 10, row 23 gives page 2 and selection 3.
                            DataGrid1.SelectedIndex = intI Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = intI \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            ShowGridSelectData(.Rows(intI))
                            Exit For
                        End If
                    ElseIf parAcmWordNum <> Nothing Then
                        If .Rows(intI)("acmWordNum") = parAcmWordNum Then
                            DataGrid1.DataSource = dt
                            DataGrid1.SelectedIndex = intI Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = intI \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            ShowGridSelectData(.Rows(intI))
                            Exit For
                        End If
                    End If
                    ' Only reached on the last row when nothing matched, because a match exits
                    ' first. An empty table shows no message, and a call with neither key also
                    ' ends here.
                    If intI = .Rows.Count - 1 Then
                        ToolsFun.WebMsgFun.Show("來源資料被過濾，無法移到該筆資料。")
                    End If
                Next
            End If
            .Dispose()
        End With
        dt = Nothing
    End Sub

#End Region

End Class
