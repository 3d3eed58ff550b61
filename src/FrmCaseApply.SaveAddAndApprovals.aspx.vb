' Saves a new case application and runs its approval steps. UpdateAddData reads values from page
' controls, inserts the main record and the child controls' data in one SQL transaction, and
' commits. It then runs the approval routine chosen by strModFlag, UpdateAcmReadyFlag, a
' word-number check and an optional transfer update. AccPassProcess and SecPassProcess each use
' their own connection and transaction to write approval flags to "actMain", and also to
' "actMain2" when auto-bid is checked and "actPay" when auto-temp-pay is checked. Checkbox
' tooltips that carry "-(代)" mark flags set on another's behalf, and they decide whether dependent
' flags get rewritten.
Imports DB.ActComFun.DAT
Imports DB.Base.BIZ
Imports DB.BaseSql.DAT
Imports DB.DbSum.DAT
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports DB.ActFun.DAT
Imports ToolsFun

Partial Public Class FrmCaseApply
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns "Y" after a successful save, or "N" after showing the error message. No return type
    ''' is declared, so the result is an Object holding one of those strings.
    ''' </summary>
    Private Function UpdateAddData()
        Dim intAccMonth As Integer
        Dim intAccDay As Integer
        Dim strPayName As String
        Dim strStaffName As String

        Dim objConnect As SqlConnection
        Dim cmdChild As SqlCommand
        Dim trs As SqlTransaction
        objConnect = MsDbFun.NewConn
        objConnect.Open()
        cmdChild = objConnect.CreateCommand
        cmdChild.CommandType = CommandType.Text
        ' cmdChild is bound to trs, so the helpers that receive cmdChild run inside the same
        ' transaction as the main insert: SaveAutoBidData, SaveAutoTempPay,
        ' UpdateAcmNoPrvInActVisa and UpdateMainTrl.
        trs = objConnect.BeginTransaction
        cmdChild.Connection = objConnect
        cmdChild.Transaction = trs

        Dim strAppDate As String
        Dim strDepNo As String

        Try
            ' The application date comes from the mark-date box converted by WebDateFun.StrToDate.
            ' Accounting month and day are worked out separately below.
            strAppDate = WebDateFun.StrToDate(TBAcmMarkDate.Text)
            strDepNo = ""
            Dim strBgtDepNo As String
            Dim strAccountDate As String

            '計算預算歸屬年月
            If strShowDDLOulYear = "1" Then
                ' When strShowDDLOulYear is "1", the accounting month and day are fixed at 1 and
                ' 1, and strDepNo is "1". Otherwise BaseBiz.GetAccountDate is handed the mark
                ' date, intDefYear and intDefMonth to fill intAccMonth and intAccDay, and strDepNo
                ' stays "".
                intAccMonth = 1
                intAccDay = 1
                strDepNo = "1"
            Else
                BaseBiz.GetAccountDate(TBAcmMarkDate.Text, intDefYear, intDefMonth, intAccMonth, intAccDay)
            End If

            ' The budget department is sent to the insert only when it differs from DDLWorkDep's
            ' selected value; a matching value is stored as a null string.
            strBgtDepNo = objCtrl2.GetBgtDep
            ' The year part is intDefYear plus 1911, with no zero padding. For example, 112 with
            ' accounting month and day 1 and 1 gives "2023/1/1".
            strAccountDate = (intDefYear + 1911) & "/" & intAccMonth & "/" & intAccDay

            '零用金領取人
            Dim TxtCtrl As TextBox
            ' Every control in the steps below is looked up with FindControl and read only if
            ' found. A missing control leaves the default: "" for most values, but strPayName and
            ' strStaffName have no default and stay Nothing.
            TxtCtrl = CType(FindControl("TBAcmPayName"), TextBox)
            If Not (TxtCtrl Is Nothing) Then
                strPayName = TxtCtrl.Text
            End If

            'ddl控制項處理
            Dim ddlCtrl As DropDownList

            ddlCtrl = CType(FindControl("DDLStaffName"), DropDownList)
            If Not (ddlCtrl Is Nothing) Then
                strStaffName = ddlCtrl.SelectedValue
            End If

            'checkbox控制項處理
            Dim strEpayment As String = ""
            Dim strAutoTempPay As String = ""
            Dim strAutoBid As String = ""
            Dim strProdMethod As String = ""
            Dim strAcmVisaKind As String = ""
            Dim strAcmProdDepCode As String = ""
            Dim strMemo As String = ""
            Dim strSubMemo As String = ""
            Dim strAllowanceFlag As String = ""
            Dim strDocFlag As String = ""
            Dim strSeparateFlag As String = ""
            Dim strSubNum As String
            Dim cb_Ctrl As CheckBox
            ' Each checkbox becomes "1" when checked and "0" when not. An absent checkbox leaves
            ' "", which differs from an unchecked one.
            cb_Ctrl = CType(FindControl("CBEPayment"), CheckBox)
            If Not (cb_Ctrl Is Nothing) Then
                strEpayment = IIf(cb_Ctrl.Checked = True, "1", "0")
            End If

            cb_Ctrl = CType(FindControl("CBAutoBid"), CheckBox)
            If Not (cb_Ctrl Is Nothing) Then
                strAutoBid = IIf(cb_Ctrl.Checked = True, "1", "0")
            End If

            cb_Ctrl = CType(FindControl("CBAutoTempPay"), CheckBox)
            If Not (cb_Ctrl Is Nothing) Then
                strAutoTempPay = IIf(cb_Ctrl.Checked = True, "1", "0")
            End If

            cb_Ctrl = CType(FindControl("CBAllowanceFlag"), CheckBox)
            If Not (cb_Ctrl Is Nothing) Then
                strAllowanceFlag = IIf(cb_Ctrl.Checked = True, "1", "0")
            End If

            cb_Ctrl = CType(FindControl("CBDocFlag"), CheckBox)
            If Not (cb_Ctrl Is Nothing) Then
                strDocFlag = IIf(cb_Ctrl.Checked = True, "1", "0")
            End If

            cb_Ctrl = CType(FindControl("CBSeparateFlag"), CheckBox)
            If Not (cb_Ctrl Is Nothing) Then
                strSeparateFlag = IIf(cb_Ctrl.Checked = True, "1", "0")
            End If

            ddlCtrl = CType(FindControl("DDLAcmProdDepCode"), DropDownList)
            If Not (ddlCtrl Is Nothing) Then
                strAcmProdDepCode = ddlCtrl.SelectedValue
            End If

            ddlCtrl = CType(FindControl("DDLAcmVisaKind"), DropDownList)
            If Not (ddlCtrl Is Nothing) Then
                strAcmVisaKind = ddlCtrl.SelectedValue
            End If

            ddlCtrl = CType(FindControl("DDLAcmProdMethod"), DropDownList)
            If Not (ddlCtrl Is Nothing) Then
                strProdMethod = ddlCtrl.SelectedValue
            End If

            TxtCtrl = CType(FindControl("TBAcmMemo"), TextBox)
            If Not (TxtCtrl Is Nothing) Then
                strMemo = TxtCtrl.Text
            End If
            TxtCtrl = CType(FindControl("TBAcmSubMemo"), TextBox)
            If Not (TxtCtrl Is Nothing) Then
                strSubMemo = TxtCtrl.Text
            End If

            ' strSubNum starts as "0" and is later passed through CInt for the insert. Non-numeric
            ' text in TBWordSubNum makes CInt throw, which ends in the Catch and returns "N".
            strSubNum = 0
            TxtCtrl = CType(FindControl("TBWordSubNum"), TextBox)
            If Not (TxtCtrl Is Nothing) Then
                strSubNum = TxtCtrl.Text
            End If

            '實際繳回期程、
            Dim intActPayHour = 0
            Dim strPrePayDate = ""
            Dim strReturnDate = ""
            TxtCtrl = CType(FindControl("TBAcpPayHour"), TextBox)
            If Not (TxtCtrl Is Nothing) Then
                ' Val reads only the leading number of the text, so an empty box gives 0 and "8
                ' hours" gives 8.
                intActPayHour = Val(TxtCtrl.Text)
            End If
            TxtCtrl = CType(FindControl("TBAcpReturnDate"), TextBox)
            If Not (TxtCtrl Is Nothing) Then
                strReturnDate = TxtCtrl.Text
            End If
            TxtCtrl = CType(FindControl("TBAcpPrePayDate"), TextBox)
            If Not (TxtCtrl Is Nothing) Then
                strPrePayDate = TxtCtrl.Text
            End If

            '新增接收單號
            TBAcmWordNum.Text = BasicActFun.GetNewAcmWordNum(Nothing, Nothing, 0, Nothing, Nothing, intDefYear, 0, Nothing, Nothing)

            ' A new word number has just been written to TBAcmWordNum.Text, and the sub-number box
            ' is reset to 0 for it. strSubNum was already read above, so the insert still uses the
            ' value the user typed.
            TxtCtrl = CType(FindControl("TBWordSubNum"), TextBox)
            If Not (TxtCtrl Is Nothing) Then
                TxtCtrl.Text = 0
            End If


            '2012/1/4 新增需求單位與請購人員
            Dim dep_Ctrl As DropDownList
            ' The requiring department and requester are optional controls; if either is missing,
            ' "" is stored.
            Dim strRequireDepCode As String = ""
            Dim txt_Ctrl As TextBox
            Dim strRequireUserName As String = ""
            dep_Ctrl = CType(FindControl("DDLRequireDep"), DropDownList)
            If Not (dep_Ctrl Is Nothing) Then
                strRequireDepCode = dep_Ctrl.SelectedValue
            End If
            txt_Ctrl = CType(FindControl("TBRequireUserName"), TextBox)
            If Not (txt_Ctrl Is Nothing) Then
                strRequireUserName = txt_Ctrl.Text
            End If

            '計畫群組判斷
            Dim StrGrpFlag As String = ""
            ' The group flag comes from TBCateGrpFlag when that box exists, and otherwise falls
            ' back to the page field strCateGrpFlag.
            txt_Ctrl = CType(FindControl("TBCateGrpFlag"), TextBox)
            If Not (txt_Ctrl Is Nothing) Then
                StrGrpFlag = txt_Ctrl.Text
            Else
                StrGrpFlag = strCateGrpFlag
            End If
            '自辦/流用註記
            Dim strFlowFlag As String = ""
            ' The CBSelfProdFlag checkbox feeds strFlowFlag as "1" or "0".
            cb_Ctrl = CType(FindControl("CBSelfProdFlag"), CheckBox)
            If Not (cb_Ctrl Is Nothing) Then
                strFlowFlag = IIf(cb_Ctrl.Checked = True, "1", "0")
            End If

            ' Inserts the main record inside trs, keyed by intDefYear and the trimmed tooltip of
            ' TBAcmWordNum. Commas are stripped from the money text before Val, so "12,345" is
            ' stored as 12345. The CBAccPassFlag and CBAcmUnitPassFlag boxes are stored as "1" or
            ' "0". Both create and update times are Date.Now.
            BaseAct.InsertActMainData(intDefYear, Trim(TBAcmWordNum.ToolTip), strDefKidNum, intAccMonth, intAccDay, _
            strAccountDate, strDepNo, 0, 0, 0, IIf(strBgtDepNo = DDLWorkDep.SelectedValue, vbNullString, strBgtDepNo), vbNullString, vbNullString, _
            TBAcmWordNum.Text, CInt(strSubNum), TBAcmTopWordNum.Text, TBAcmTopWordNum.Text, strAppDate, strDefTeamNo, strLoginDepNo, _
            vbNullString, strLoginUserNo, DDLWorkDep.SelectedValue, vbNullString, TBEmpName.Text, vbNullString, vbNullString, vbNullString, _
            vbNullString, vbNullString, vbNullString, Val(Replace(TBAcmMoney.Text, ",", "")), strMemo, strSubMemo, 0, vbNullString, 0.0, strDocFlag, strAllowanceFlag, _
            strSeparateFlag, strPayName, 0, vbNullString, Date.Now, strLoginUserName, Date.Now, strLoginUserName, IIf(CBAccPassFlag.Checked = True, "1", "0") _
            , vbNullString, vbNullString, strLoginUserName, vbNullString, vbNullString, vbNullString, 0, vbNullString _
            , strStaffName, IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), vbNullString, vbNullString, strLoginUserName _
            , -1, Nothing, trs, Nothing, strEpayment, strAutoTempPay, _
            vbNullString, strAcmProdDepCode, strAcmVisaKind, strProdMethod, Format(Date.Now(), "yyyy/MM/dd HH:mm:ss"), strAutoBid, intActPayHour, _
            strReturnDate, vbNullString, strPrePayDate, strRequireDepCode, strRequireUserName, StrGrpFlag, vbNullString, strFlowFlag, _
            vbNullString, vbNullString, vbNullString, vbNullString, vbNullString, _
            vbNullString, vbNullString, vbNullString, vbNullString, vbNullString)

            ' Each child control saves its own data into the same transaction after the main
            ' record, so the whole set commits or rolls back together. A control that is Nothing
            ' is skipped.
            If Not (objCtrl1 Is Nothing) Then
                objCtrl1.SaveData(Nothing, trs)
            End If
            If Not (objCtrl2 Is Nothing) Then
                objCtrl2.SaveData(Nothing, trs)
            End If
            If Not (objCtrl3 Is Nothing) Then
                objCtrl3.SaveData(Nothing, trs)
            End If
            If Not (objCtrl4 Is Nothing) Then
                objCtrl4.SaveData(, trs)
            End If
            If Not (objCtrl5 Is Nothing) Then
                objCtrl5.SaveData(, trs)
            End If
            If Not (objCtrl7 Is Nothing) Then
                objCtrl7.SaveData(, trs)
            End If

            ' intDbIndex stays 0 unless auto-bid data is saved, and then it is 2. SaveAutoTempPay
            ' receives it twice: as is, and as IIf(intDbIndex > 0, intDbIndex, 1). Without
            ' auto-bid that gives 0 and 1; with it, 2 and 2.
            Dim intDbIndex As Integer
            intDbIndex = 0
            cb_Ctrl = CType(FindControl("CBAutoBid"), CheckBox)
            If Not (cb_Ctrl Is Nothing) Then
                If cb_Ctrl.Checked = True Then
                    BaseBidMDL.SaveAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, cmdChild, trs, objConnect)
                    intDbIndex = 2
                End If
            End If
            cb_Ctrl = CType(FindControl("CBAutoTempPay"), CheckBox)
            If Not (cb_Ctrl Is Nothing) Then
                If cb_Ctrl.Checked = True Then
                    BasePayMDL.SaveAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, intDbIndex, IIf(intDbIndex > 0, intDbIndex, 1), 1, cmdChild, trs, objConnect)
                End If
            End If
            ' Uses Val of the tooltip as the record number, together with the top word number,
            ' still inside trs, before the single commit.
            CoreFun.UpdateAcmNoPrvInActVisa(intDefYear, Val(TBAcmWordNum.ToolTip), TBAcmTopWordNum.Text, cmdChild, objConnect, trs)
            ' Everything written so far becomes permanent here. The approval routines below open
            ' their own connections and transactions, so they run after the commit and cannot undo
            ' it.
            trs.Commit()

            ' strModFlag "2", "3" and "5" pick the accounting, secretary or department approval;
            ' any other value skips approval. AccPassProcess and SecPassProcess catch their own
            ' database errors, so a failure inside them shows a message and this method still
            ' returns "Y".
            If strModFlag = "2" Then
                AccPassProcess()
            ElseIf strModFlag = "3" Then
                SecPassProcess()
            ElseIf strModFlag = "5" Then
                DepPassProcess()
            End If
            UpdateAcmReadyFlag()

            ' Checks the newly assigned word number against intDefYear and the record number after
            ' the commit.
            BudgetDT.ChkWordNum(TBAcmWordNum.Text, "0", Nothing, Nothing, 0, Nothing, Nothing, intDefYear, Trim(TBAcmWordNum.ToolTip), True, Nothing, Nothing)

            ' The hidden TBOtherUnitFlag is cleared only after UpdateMainTrl returns. If that call
            ' throws, the flag stays set for the next save.
            If TBOtherUnitFlag.Value <> "" Then
                UpdateMainTrl(cmdChild, trs, objConnect)
                '撥空過戶
                TBOtherUnitFlag.Value = ""
            End If

            Return "Y"
        Catch ex As Exception
            ' The message is shown before the rollback. A failure after the commit (approval step,
            ' word-number check, transfer update) finds trs already completed, so only an open trs
            ' is rolled back.
            WebMsgFun.Show(ex.Message)
            If trs.Connection IsNot Nothing Then trs.Rollback()
            Return "N"
        Finally
            cmdChild.Dispose()
            objConnect.Close()
            objConnect.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Acts only outside add and edit mode, only while the box is enabled, and only when the posted
    ''' event source equals this checkbox's UniqueID. CheckedChanged raised during other postbacks
    ''' is therefore ignored.
    ''' </summary>
    Protected Sub CBAccPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAccPassFlag.CheckedChanged
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            If CBAccPassFlag.Enabled = True AndAlso Request.Form(postEventSourceID) = CBAccPassFlag.UniqueID Then
                ' Appending "" turns a Nothing result into "", so Val gives 0 and the approval
                ' change goes ahead. Any non-zero result blocks it with a message.
                Dim strCheckResult As String = ActDataStatus.ChkPayDataPassStatus(intDefYear, TBAcmWordNum.ToolTip, TBAcmWordNum.Text)
                If Val(strCheckResult & "") = 0 Then
                    AccPassProcess()
                    UpdateAcmReadyFlag()
                Else
                    WebMsgFun.Show("本筆資料已有核銷資料被會計室審核，無法取消審核。")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks the stage with ChkStageData using stage 1, then writes the secretary, unit and
    ''' accounting approval flags in one transaction of its own. The page's checkbox states decide
    ''' each value written.
    ''' </summary>
    Private Sub AccPassProcess()
        Dim strChk As String
        ' A result other than "OK" is shown to the user, and the approval is left as it is.
        strChk = BaseFun.ChkStageData(intDefYear, TBAcmWordNum.ToolTip, 1)
        If strChk <> "OK" Then
            WebMsgFun.Show(strChk)
            Exit Sub
        End If

        Dim ts1 As SqlTransaction
        Dim cmd1 As SqlCommand
        Dim cn1 As SqlConnection
        cn1 = MsDbFun.NewConn
        cn1.Open()
        cmd1 = cn1.CreateCommand
        cmd1.CommandType = CommandType.Text
        ts1 = cn1.BeginTransaction
        cmd1.Connection = cn1
        cmd1.Transaction = ts1

        Dim strAcmAccPassDate As String
        Dim strAcmAccPassUserNo As String
        Dim strAccRepDate As String
        Dim strAccRepUserNo As String
        Dim strAcmPassMemo As String
        Dim txtCtrl As TextBox
        Dim cbCtrl As CheckBox

        Try
            strAcmAccPassDate = ""
            ' The accounting approver recorded is the login user name, while the date depends on
            ' whether the box is checked.
            strAcmAccPassUserNo = strLoginUserName
            strAccRepDate = ""
            strAccRepUserNo = ""
            strAcmPassMemo = ""
            txtCtrl = CType(FindControl("TBAcmPassMemo"), TextBox)
            If Not (txtCtrl Is Nothing) Then
                strAcmPassMemo = txtCtrl.Text
            End If

            ' When accounting approval is on, the date comes from TBAcmPassDate, or today if that
            ' is empty or fails to convert; the & "" turns Nothing into "". Approval also forces
            ' the unit and secretary boxes on, so the writes below record them as approved too.
            cbCtrl = CType(FindControl("CBAccPassFlag"), CheckBox)
            If Not (cbCtrl Is Nothing) AndAlso cbCtrl.Checked = True Then
                txtCtrl = CType(FindControl("TBAcmPassDate"), TextBox)
                If Not (txtCtrl Is Nothing) Then
                    strAcmAccPassDate = WebDateFun.StrToDate(Trim(txtCtrl.Text)) & ""
                End If
                If strAcmAccPassDate = "" Then
                    strAcmAccPassDate = Date.Today.Date
                End If
                CBAcmUnitPassFlag.Checked = True
                CBSecrearyFlag.Checked = True


            Else
                ' When accounting approval is off, the date is "". A secretary or unit box is
                ' unchecked, and its tooltip cleared, only if its tooltip contains "-(代)" after
                ' the first character (IndexOf > 0). A flag recorded by a real approver is left
                ' alone.
                strAcmAccPassDate = ""
                strAccRepDate = ""
                strAccRepUserNo = ""
                If CBSecrearyFlag.ToolTip.IndexOf("-(代)") > 0 Then
                    CBSecrearyFlag.ToolTip = ""
                    CBSecrearyFlag.Checked = False
                End If
                If CBAcmUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then
                    CBAcmUnitPassFlag.ToolTip = ""
                    CBAcmUnitPassFlag.Checked = False
                End If
            End If
            '傳入處理索引碼(自動繳回之暫支單主檔)
            Dim intADbIndex As Integer = 0
            Dim intVDbIndex As Integer = 0
            '傳入處理索引碼(自動申請之自行發包單主檔)
            '傳入處理索引碼(自動暫付款主檔)
            '              先主檔，再暫支，而後單號	
            If CBSecrearyFlag.ToolTip.Replace("｜", "") = "" Then
                BaseAct.UpdateSecrearyFlag(intDefYear, Val(TBAcmWordNum.ToolTip), 0, IIf(CBSecrearyFlag.Checked = True, "1", "0"), _
                                   strLoginUserName & "-(代)", vbNullString, -1, vbNullString, cn1, cmd1, ts1, vbNullString)
            End If
            ' The unit flag follows the same empty-tooltip rule. It is written to the main record
            ' first, then to "actMain2" if auto-bid is checked (which sets intVDbIndex to 1), then
            ' to "actPay" if auto-temp-pay is checked. That order lets the pay update receive
            ' intVDbIndex.
            If CBAcmUnitPassFlag.ToolTip.Replace("｜", "") = "" Then
                '>主檔
                BaseAct.UpdateAcmUnitPassFlag("actMain", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strAcmAccPassDate, _
                strLoginUserName & "-(代)", 0, -1, -1, vbNullString, cn1, cmd1, ts1, vbNullString)
                cbCtrl = CType(FindControl("CBEPayment"), CheckBox)
                If Not (cbCtrl Is Nothing) Then
                    cbCtrl.Enabled = False
                End If
                cbCtrl = CType(FindControl("CBAutoBid"), CheckBox)
                If Not (cbCtrl Is Nothing) AndAlso cbCtrl.Checked = True Then
                    BaseAct.UpdateAcmUnitPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strAcmAccPassDate, _
                            strLoginUserName & "-(代)", 0, -1, -1, vbNullString, cn1, cmd1, ts1, vbNullString)
                    intVDbIndex = 1
                End If

                cbCtrl = CType(FindControl("CBAutoTempPay"), CheckBox)
                If Not (cbCtrl Is Nothing) AndAlso cbCtrl.Checked = True Then
                    '>暫支
                    BasePayMDL.UpdateAcpUnitPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strAcmAccPassDate, _
                            strLoginUserName & "-(代)", -1, intADbIndex, intVDbIndex, intDefYear, 1, -1, vbNullString, cn1, cmd1, ts1)
                End If
            End If
            '更新會計室審核
            BaseAct.UpdateAccPassFlag("actMain", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAccPassFlag.Checked = True, "1", "0"), strAcmAccPassDate, _
                              strAcmAccPassUserNo, -1, -1, -1, strAcmPassMemo, cn1, cmd1, ts1, vbNullString)
            ' The accounting flag above is written on every call, whatever the tooltips say,
            ' together with the pass memo. CBEPayment is then disabled.
            cbCtrl = CType(FindControl("CBEPayment"), CheckBox)
            If Not (cbCtrl Is Nothing) Then
                cbCtrl.Enabled = False
            End If
            ' The accounting flag is repeated for "actMain2" and "actPay" under the same checkbox
            ' conditions. intADbIndex stays 0 throughout this method.
            cbCtrl = CType(FindControl("CBAutoBid"), CheckBox)
            If Not (cbCtrl Is Nothing) AndAlso cbCtrl.Checked = True Then
                '>主檔
                BaseAct.UpdateAccPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAccPassFlag.Checked = True, "1", "0"), strAcmAccPassDate, _
                         strAcmAccPassUserNo, -1, -1, -1, vbNullString, cn1, cmd1, ts1, vbNullString)
                intVDbIndex = 1
            End If
            cbCtrl = CType(FindControl("CBAutoTempPay"), CheckBox)
            If Not (cbCtrl Is Nothing) AndAlso cbCtrl.Checked = True Then
                '>暫支
                BasePayMDL.UpdateAccPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), intDefYear, 1, IIf(CBAccPassFlag.Checked = True, "1", "0"), strAcmAccPassDate, _
                                  -1, 0, vbNullString, strLoginUserName, intADbIndex, intVDbIndex, cn1, cmd1, ts1, vbNullString)
            End If
            ' All flag writes in this method commit together; any exception rolls all of them back
            ' and shows its message.
            ts1.Commit()
        Catch ex As Exception
            ts1.Rollback()
            WebMsgFun.Show(ex.Message)
        Finally
            ts1.Dispose()
            cmd1.Dispose()
            cn1.Close()
            cn1.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same guards as the accounting handler, but runs no payment-status check before
    ''' changing the secretary approval.
    ''' </summary>
    Protected Sub CBSecrearyFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBSecrearyFlag.CheckedChanged
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            If CBSecrearyFlag.Enabled = True AndAlso Request.Form(postEventSourceID) = CBSecrearyFlag.UniqueID Then
                SecPassProcess()
                UpdateAcmReadyFlag()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the secretary flag and, when allowed, the unit flags, in a transaction of its own.
    ''' The date comes from objCtrl3.
    ''' </summary>
    Private Sub SecPassProcess()
        Dim ts1 As SqlTransaction
        Dim cmd1 As SqlCommand
        Dim cn1 As SqlConnection
        cn1 = MsDbFun.NewConn
        cn1.Open()
        cmd1 = cn1.CreateCommand
        cmd1.CommandType = CommandType.Text
        ts1 = cn1.BeginTransaction
        cmd1.Connection = cn1
        cmd1.Transaction = ts1

        Dim strSecDate As String
        Dim strAcmUnitPassFlag As String

        Try
            ' An empty quotation date, or one StrToDate cannot convert, falls back to today. For
            ' example, "" gives today's date.
            strSecDate = objCtrl3.GetAcmQuotDate
            If strSecDate = "" Then
                strSecDate = Date.Today.Date
            Else
                strSecDate = WebDateFun.StrToDate(strSecDate) & ""
                If strSecDate = "" Then
                    strSecDate = Date.Today.Date
                End If
            End If

            ' If the unit tooltip contains "｜" after its first character, its first segment is the
            ' recorded approver. If that segment ends with "-(代)" (the last four characters), the
            ' unit box follows the secretary box and its tooltip is cleared. For example,
            ' "A-(代)｜B" yields "A-(代)", which matches.
            If CBSecrearyFlag.Checked = True Then
                If CBAcmUnitPassFlag.ToolTip.IndexOf("｜") > 0 Then
                    strAcmUnitPassFlag = CBAcmUnitPassFlag.ToolTip.Split("｜")(0)
                    If Right(strAcmUnitPassFlag, 4) = "-(代)" Then
                        CBAcmUnitPassFlag.Checked = True
                        CBAcmUnitPassFlag.ToolTip = ""
                    End If
                End If
            Else
                If CBAcmUnitPassFlag.ToolTip.IndexOf("｜") > 0 Then
                    strAcmUnitPassFlag = CBAcmUnitPassFlag.ToolTip.Split("｜")(0)
                    If Right(strAcmUnitPassFlag, 4) = "-(代)" Then
                        CBAcmUnitPassFlag.Checked = False
                        CBAcmUnitPassFlag.ToolTip = ""
                    End If
                End If
            End If

            '傳入處理索引碼(自動繳回之暫支單主檔)
            Dim intADbIndex As Integer = 0
            ' The secretary flag below is always written, with the plain login name and no "-(代)"
            ' suffix, unlike in AccPassProcess.
            Dim intVDbIndex As Integer = 0
            '傳入處理索引碼(自動申請之自行發包單主檔)
            '傳入處理索引碼(自動暫付款主檔)
            '              先主檔，再暫支，而後單號	
            BaseAct.UpdateSecrearyFlag(intDefYear, Val(TBAcmWordNum.ToolTip), 0, IIf(CBSecrearyFlag.Checked = True, "1", "0"), _
                               strLoginUserName, vbNullString, -1, vbNullString, cn1, cmd1, ts1, vbNullString)
            Dim cbCtrl As CheckBox
            ' Unit flags are rewritten only when the tooltip is empty, either cleared above or
            ' never set. They go to the main record, then "actMain2" for auto-bid (setting
            ' intVDbIndex to 1), then "actPay" for auto-temp-pay.
            If CBAcmUnitPassFlag.ToolTip = "" Then
                '更新主檔
                BaseAct.UpdateAcmUnitPassFlag("actMain", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strSecDate, _
                               strLoginUserName & "-(代)", 0, -1, -1, vbNullString, cn1, cmd1, ts1, vbNullString)
                cbCtrl = CType(FindControl("CBEPayment"), CheckBox)
                If Not (cbCtrl Is Nothing) Then
                    cbCtrl.Enabled = False
                End If
                cbCtrl = CType(FindControl("CBAutoBid"), CheckBox)
                If Not (cbCtrl Is Nothing) AndAlso cbCtrl.Checked = True Then
                    BaseAct.UpdateAcmUnitPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strSecDate, _
                               strLoginUserName & "-(代)", 0, -1, -1, vbNullString, cn1, cmd1, ts1, vbNullString)
                    intVDbIndex = 1
                End If

                cbCtrl = CType(FindControl("CBAutoTempPay"), CheckBox)
                If Not (cbCtrl Is Nothing) AndAlso cbCtrl.Checked = True Then
                    BasePayMDL.UpdateAcpUnitPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strSecDate, _
                               strLoginUserName & "-(代)", -1, intADbIndex, intVDbIndex, intDefYear, 1, -1, vbNullString, cn1, cmd1, ts1)
                End If
            End If
            ' The secretary and unit writes commit as one unit; on an exception they are rolled
            ' back and the message is shown.
            ts1.Commit()
        Catch ex As Exception
            ts1.Rollback()
            WebMsgFun.Show(ex.Message)
        Finally
            ts1.Dispose()
            cmd1.Dispose()
            cn1.Close()
            cn1.Dispose()
        End Try
    End Sub
End Class
