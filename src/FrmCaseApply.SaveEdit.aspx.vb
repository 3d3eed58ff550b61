' Saves the edits to an existing case record in one SQL transaction and returns "Y" or "N".
' UpdateEditData reads the page's inputs, many of them looked up by ID so that absent controls
' fall back to defaults. It works out the accounting month and day, writes the main row through
' BaseAct.EditActMainData, and lets each loaded sub-control save its own section on the same
' transaction. It then rebuilds the auto-bid and auto-temp-pay rows and commits. Only after the
' commit does it run the approval step that strModFlag selects, and then UpdateAcmReadyFlag.
Imports DB.ActComFun.DAT
Imports DB.ActFun.DAT
Imports DB.ActToOldAcc.BIZ
Imports DB.BasicData.DAT
Imports DB.BaseSql.DAT
Imports DB.DbSum.DAT
Imports DB.sysMenu.DAT
Imports MyDBTools
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.WebMsgFun
Imports DB.Base.BIZ

Partial Public Class FrmCaseApply
    Inherits System.Web.UI.Page

    '記錄物件

#Region "更新資料庫"
    '更新 ActMain 資料庫,ActAcceptPeople,core_BidAnn
    '新增時呼叫InsertData,修改時呼叫本函數直接更新
    '返回修改是否成功: Y-成功 N-不成功
    Private Function UpdateEditData() As String
        Dim conn As SqlConnection = NewConn()
        conn.Open()
        ' The command and every helper below share this one transaction, so a failure before the
        ' commit rolls back the main row, the child sections and the bid and pay rows together.
        Dim cmd As SqlCommand = conn.CreateCommand()
        cmd.CommandType = CommandType.Text
        Dim tx As SqlTransaction = conn.BeginTransaction()
        cmd.Connection = conn
        cmd.Transaction = tx
        Try
            ' The typed date is converted here for the mark-date field. GetAccountDate below reads
            ' the raw text instead.
            Dim strAcmMarkDate As String = StrToDate(TBAcmMarkDate.Text, 0)
            Dim strAcmMemo As String = ""
            Dim intAccMonth As Integer
            Dim intAccDay As Integer
            '2016/5/24 如果是共用預設機關,則不須再作月份轉會計月份的計算
            If strShowDDLOulYear = "1" Then
                ' For the shared default agency the month and day are fixed at 1 rather than
                ' derived from the typed date.
                intAccMonth = 1
                intAccDay = 1
                strAcmMemo = "1"
            Else
                ' intAccMonth and intAccDay are assigned nowhere else on this path, so whatever
                ' this call leaves in them goes into ActMarkDate and EditActMainData.
                BaseBiz.GetAccountDate(TBAcmMarkDate.Text, intDefYear, intDefMonth, intAccMonth, intAccDay, Nothing)
            End If
            ' The saved value is passed on only when it differs from DDLWorkDep.SelectedValue;
            ' otherwise EditActMainData receives Nothing in that position.
            Dim strPreBgtDep As String = objCtrl2.GetBgtDep '先保存，因為後會改變
            Dim strUnitPassUser As String = ""
            Dim strUnitPassDate As String = ""
            'ControlPassDeal 用了｜符號，Split後可能變成三個
            If CBAcmUnitPassFlag.ToolTip.IndexOf("｜") > 0 Then
                strUnitPassUser = CBAcmUnitPassFlag.ToolTip.Split("｜")(0)
                strUnitPassDate = CBAcmUnitPassFlag.ToolTip.Split("｜")(1)
            End If

            ' Built as (intDefYear + 1911)/intAccMonth/intAccDay with no zero padding, so 105, 3 and 7
            ' give "2016/3/7". When strShowDDLOulYear is "1" it always ends in "/1/1".
            Dim ActMarkDate As String = (intDefYear + 1911) & "/" & intAccMonth & "/" & intAccDay
            ' If the control is absent, strPayName stays Nothing rather than "", and Nothing is
            ' what gets written.
            Dim tbPayName As TextBox = DirectCast(FindControl("TBAcmPayName"), TextBox)
            Dim strPayName As String
            If Not tbPayName Is Nothing Then
                strPayName = tbPayName.Text
            End If

            ' The staff name falls back to Nothing in the same way when the list is absent.
            Dim ddlStaffName As DropDownList = DirectCast(FindControl("DDLStaffName"), DropDownList)
            Dim strStaffName As String
            If Not ddlStaffName Is Nothing Then
                strStaffName = ddlStaffName.SelectedValue
            End If

            Dim strAcmEPayment As String '電子支付
            Dim strAcpAutoTempPay As String '自動暫付
            Dim strAcpAutoBid As String '自動開標
            Dim strAcmProdDepCode As String
            Dim strAcpProdMethod As String '付款方式
            Dim strAcmMemo_New As String '摘要
            Dim strAcmSubMemo As String '註解
            Dim strAcmVisaKind As String '表單種類
            Dim strAcmAllowanceFlag As String '津貼旗號
            Dim strAcmDocFlag As String '公文旗號
            Dim strAcmSeparateFlag As String '分段請款註記

            ' These start as "" so that a flag whose control is absent is sent as empty, not as
            ' "0".
            strAcmEPayment = ""
            strAcpAutoTempPay = ""
            strAcpAutoBid = ""
            strAcmProdDepCode = ""
            strAcpProdMethod = ""
            strAcmMemo_New = ""
            strAcmSubMemo = ""
            strAcmVisaKind = ""
            strAcmAllowanceFlag = ""
            strAcmDocFlag = ""
            strAcmSeparateFlag = ""
            ' 電子支付
            Dim tmpCheckBox As CheckBox = DirectCast(FindControl("CBEPayment"), CheckBox)
            If Not tmpCheckBox Is Nothing Then
                ' This pattern repeats for each checkbox: a present control yields "1" when
                ' checked and "0" when not.
                strAcmEPayment = IIf(tmpCheckBox.Checked, "1", "0")
            End If
            '自動開標
            tmpCheckBox = DirectCast(FindControl("CBAutoBid"), CheckBox)
            If Not tmpCheckBox Is Nothing Then
                strAcpAutoBid = IIf(tmpCheckBox.Checked, "1", "0")
            End If
            '自動暫付
            tmpCheckBox = DirectCast(FindControl("CBAutoTempPay"), CheckBox)
            If Not tmpCheckBox Is Nothing Then
                strAcpAutoTempPay = IIf(tmpCheckBox.Checked, "1", "0")
            End If
            '津貼旗號
            tmpCheckBox = DirectCast(FindControl("CBAllowanceFlag"), CheckBox)
            If Not tmpCheckBox Is Nothing Then
                strAcmAllowanceFlag = IIf(tmpCheckBox.Checked, "1", "0")
            End If
            '公文旗號
            tmpCheckBox = DirectCast(FindControl("CBDocFlag"), CheckBox)
            If Not tmpCheckBox Is Nothing Then
                strAcmDocFlag = IIf(tmpCheckBox.Checked, "1", "0")
            End If
            '分段請款註記
            tmpCheckBox = DirectCast(FindControl("CBSeparateFlag"), CheckBox)
            If Not tmpCheckBox Is Nothing Then
                strAcmSeparateFlag = IIf(tmpCheckBox.Checked, "1", "0")
            End If
            Dim tmpDDLList As DropDownList = DirectCast(FindControl("DDLAcmProdDepCode"), DropDownList)
            If Not tmpDDLList Is Nothing Then
                strAcmProdDepCode = tmpDDLList.SelectedValue
            End If
            '表單種類
            tmpDDLList = DirectCast(FindControl("DDLAcmVisaKind"), DropDownList)
            If Not tmpDDLList Is Nothing Then
                strAcmVisaKind = tmpDDLList.SelectedValue
            End If
            '付款方式
            tmpDDLList = DirectCast(FindControl("DDLAcmProdMethod"), DropDownList)
            If Not tmpDDLList Is Nothing Then
                strAcpProdMethod = tmpDDLList.SelectedValue
            End If
            '摘要
            Dim tmpTextBox As TextBox = DirectCast(FindControl("TBAcmMemo"), TextBox)
            If Not tmpTextBox Is Nothing Then
                strAcmMemo_New = tmpTextBox.Text
            End If
            '註解
            tmpTextBox = DirectCast(FindControl("TBAcmSubMemo"), TextBox)
            If Not tmpTextBox Is Nothing Then
                strAcmSubMemo = tmpTextBox.Text
            End If
            ' The Integer 0 converts to the string "0", which is the default when the text box is
            ' absent.
            Dim strAcmWordSubNum As String = 0
            tmpTextBox = FindControl("TBWordSubNum")
            If Not tmpTextBox Is Nothing Then
                strAcmWordSubNum = tmpTextBox.Text
            End If
            Dim intAcpPayHour As Integer = 0
            Dim strAcpReturnDate As String = ""
            Dim strAcpPrePayDate As String = ""
            tmpTextBox = FindControl("TBAcpPayHour")
            If Not tmpTextBox Is Nothing Then
                ' Val reads only the leading number, so "abc" gives 0. "12.7" gives 12.7, which is
                ' rounded to 13 when stored in the Integer.
                intAcpPayHour = Val(tmpTextBox.Text)
            End If
            tmpTextBox = FindControl("TBAcpReturnDate")
            If Not tmpTextBox Is Nothing Then
                strAcpReturnDate = tmpTextBox.Text
            End If
            tmpTextBox = FindControl("TBAcpPrePayDate")
            If Not tmpTextBox Is Nothing Then
                strAcpPrePayDate = tmpTextBox.Text
            End If
            '申請單位名稱()申請人員id對應的單位代碼 strAcpApplyDepCode
            '申請人員名稱 strAcpApplyUserName
            Dim strAcpApplyDepCode = ""
            Dim strAcpApplyUserName = ""
            tmpDDLList = DirectCast(FindControl("DDLRequireDep"), DropDownList)
            If Not tmpDDLList Is Nothing Then
                strAcpApplyDepCode = tmpDDLList.SelectedValue
            End If
            tmpTextBox = DirectCast(FindControl("TBRequireUserName"), TextBox)
            If Not tmpTextBox Is Nothing Then
                strAcpApplyUserName = tmpTextBox.Text
            End If
            Dim strAcmCateGrpFlag As String = ""
            ' Unlike the other optional fields, a missing control here falls back to the
            ' page-level strCateGrpFlag instead of "".
            tmpTextBox = DirectCast(FindControl("TBCateGrpFlag"), TextBox)
            If Not tmpTextBox Is Nothing Then
                strAcmCateGrpFlag = tmpTextBox.Text
            Else
                strAcmCateGrpFlag = strCateGrpFlag
            End If
            Dim strAcmSelfProdFlag As String = ""
            tmpCheckBox = DirectCast(FindControl("CBSelfProdFlag"), CheckBox)
            If Not tmpCheckBox Is Nothing Then
                strAcmSelfProdFlag = IIf(tmpCheckBox.Checked, "1", "0")
            End If

            ' The arguments are positional, so inserting or removing one shifts every later
            ' meaning. Commas are stripped from the amount before Val, so "1,234" becomes 1234.
            ' TBAcmTopWordNum.Text fills two slots. The transaction tx is passed so the row joins
            ' it, and the last-modified time is sent as "yyyy/MM/dd HH:mm:ss" text.
            BaseAct.EditActMainData(intDefYear, Trim(TBAcmWordNum.ToolTip), strDefKidNum, intAccMonth, intAccDay, ActMarkDate, Nothing, 0, 0, 0, IIf(strPreBgtDep = DDLWorkDep.SelectedValue, Nothing, strPreBgtDep), Nothing, Nothing, TBAcmWordNum.Text, strAcmWordSubNum, TBAcmTopWordNum.Text, TBAcmTopWordNum.Text, strAcmMarkDate, strDefTeamNo, strLoginDepNo, Nothing, strLoginUserNo, DDLWorkDep.SelectedValue, Nothing, TBEmpName.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Val(Replace(TBAcmMoney.Text, ",", "")), strAcmMemo_New, strAcmSubMemo, 0, Nothing, 0, strAcmDocFlag, strAcmAllowanceFlag, strAcmSeparateFlag, strPayName, 0, Nothing, Nothing, Nothing, Now, strLoginUserName, IIf(CBAccPassFlag.Checked, "1", "0"), Nothing, Nothing, strLoginUserName, Nothing, Nothing, Nothing, 0, Nothing, strStaffName, IIf(CBAcmUnitPassFlag.Checked, "1", "0"), Nothing, strUnitPassDate, strUnitPassUser, -1, Nothing, tx, Nothing, strAcmEPayment, strAcpAutoTempPay, Nothing, strAcmProdDepCode, strAcmVisaKind, strAcpProdMethod, Format(Now, "yyyy/MM/dd HH:mm:ss"), strAcpAutoBid, intAcpPayHour, strAcpReturnDate, Nothing, strAcpPrePayDate, strAcpApplyDepCode, strAcpApplyUserName, strAcmCateGrpFlag, Nothing, strAcmSelfProdFlag, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' Each sub-control that was created saves its section through tx, so it commits or
            ' rolls back with the main row.
            If Not objCtrl1 Is Nothing Then
                objCtrl1.SaveData(, tx)
            End If
            If Not objCtrl2 Is Nothing Then
                objCtrl2.SaveData(, tx)
            End If
            If Not objCtrl3 Is Nothing Then
                objCtrl3.SaveData(, tx)
            End If
            If Not objCtrl4 Is Nothing Then
                objCtrl4.SaveData(, tx)
            End If
            If Not objCtrl5 Is Nothing Then
                objCtrl5.SaveData(, tx)
            End If
            If Not objCtrl7 Is Nothing Then
                objCtrl7.SaveData(, tx)
            End If
            '自動開標
            Dim intAcrBidUsePay As Integer = 0
            tmpCheckBox = DirectCast(FindControl("CBAutoBid"), CheckBox)
            If Not tmpCheckBox Is Nothing Then
                ' Existing auto-bid rows are always deleted first and rebuilt only when the box is
                ' checked. Unticking therefore removes them, and re-saving cannot duplicate them.
                ' Nothing is touched when the checkbox is absent.
                BaseBidMDL.DeleteAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, cmd, tx, conn)
                If tmpCheckBox.Checked Then
                    BaseBidMDL.SaveAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, cmd, tx, conn)
                    intAcrBidUsePay = 1
                End If
            End If
            '暫付開票->自動暫付
            tmpCheckBox = DirectCast(FindControl("CBAutoTempPay"), CheckBox)
            If Not tmpCheckBox Is Nothing Then
                ' Temp-pay rows use the same delete-then-rebuild pattern, keyed by the same year
                ' and number.
                BasePayMDL.DeleteAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, 1, cmd, tx, conn)
                If tmpCheckBox.Checked Then
                    ' intAcrBidUsePay goes in twice: once as its value and once as a 1/0 flag from
                    ' the same test. Both are 1 only when auto-bid was just saved.
                    BasePayMDL.SaveAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, intAcrBidUsePay, IIf(intAcrBidUsePay > 0, 1, 0), 1, cmd, tx, conn)
                End If
            End If

            ' The number is passed through Val here as a number, whereas the calls above pass the
            ' trimmed tooltip text.
            CoreFun.UpdateAcmNoPrvInActVisa(intDefYear, Val(TBAcmWordNum.ToolTip), TBAcmTopWordNum.Text, cmd, conn, tx)
            ' The approval step and the ready-flag update run after this commit, so a failure in
            ' them cannot undo the saved record even though the method still returns "N".
            tx.Commit()
            ' Only the values "2", "3" and "5" trigger an approval routine; any other mode goes
            ' straight to the ready-flag update.
            If strModFlag = "2" Then '程序審核
                Call AccPassProcess()
            ElseIf strModFlag = "3" Then      '確認修改
                Call SecPassProcess()
            ElseIf strModFlag = "5" Then '單位主管審核作業 2005/11/10
                Call DepPassProcess()
            End If
            ' This runs for every mode, outside the transaction and on its own connection
            ' handling.
            UpdateAcmReadyFlag()
            UpdateEditData = "Y"
        Catch e As Exception
            ' The message is shown before the rollback, and the caller gets "N". A failure after the
            ' commit (approval step, ready flag) finds tx already completed, so only an open tx is
            ' rolled back. The Finally block closes the connection on every path.
            ToolsFun.WebMsgFun.Show(e.Message())
            If tx.Connection IsNot Nothing Then tx.Rollback()
            UpdateEditData = "N"
        Finally
            ' This runs on success and on failure alike, so the connection is released even when a
            ' message has been shown.
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
    End Function
#End Region


End Class
