' Saves a payment record, whose data sits in up to nine child controls (objCtrl1 to objCtrl9),
' inside one SQL transaction, and runs the accounting-approval step. It also handles a search box
' that jumps to a record by its number, and the approval checkbox. UpdateEditData and
' UpdateAddData follow the same path. Each reads the record's visa rows, saves every control,
' updates the final flag, reads the rows again and merges both reads for the budget check, then
' commits. After the commit, strModFlag picks AccPassProcess ("2") or DepPassProcess ("5"), and
' UpdateAcmReadyFlag runs last. AccPassProcess either joins a caller's transaction or works on its
' own, depending on what ChecMSDbCon reports.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports ToolsFun.WebDateFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebAppFun
Imports ToolsFun.WebDGridFun
Imports ToolsFun.WebDDListFun
Imports ToolsFun.WebMsgFun
Imports ToolsFun.WebPageFun
Imports ToolsFun.CookieFun
Imports DB.Base.BIZ.ActDataBIZ
Imports BL.ActBudgetCheck.Biz

Partial Public Class FrmCysalinOther
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns "Y" on success, or "N" after showing the exception message; callers learn the
    ''' outcome from the string rather than from an exception.
    ''' </summary>
    Private Function UpdateEditData() As String

        Dim objConn As SqlConnection = MsDbFun.NewConn()
        Dim objSql As System.Data.SqlClient.SqlCommand
        Dim objTrans As SqlTransaction
        objConn.Open()
        objSql = objConn.CreateCommand
        objSql.CommandType = CommandType.Text

        Dim dtNewVisaData As DataTable, dtAccPassFlagData As DataTable
        ' All writes below share this one transaction, passed to each SaveData and helper, so the
        ' budget check sees the uncommitted rows written by the saves.
        objTrans = objConn.BeginTransaction
        objSql.Connection = objConn
        objSql.Transaction = objTrans
        Try
            ' Read before any save, so rows that the save changes or removes still reach the
            ' budget check in their earlier form.
            dtNewVisaData = ActDataFun.GetActPayVisaDT(intDefYear, objCtrl1.GetAcmNo, intDefYear, "1", objConn, objTrans)
            If strSentFlag = "1" Then
                ' Within the save transaction, so a failed save keeps the posted ledger rows.
                DB.ActToOldAcc.BIZ.PayVisaToAccData.DeleteAccVisaData(intDefYear, objCtrl1.GetAcmNo, 0, 0, _
                                                       intDefYear, "1", 0, 0, objSql, objConn, objTrans)
            End If
            ' objCtrl1 and objCtrl2 are saved without a Nothing check, so they must exist here;
            ' objCtrl3 to objCtrl9 are optional and skipped when Nothing.
            objCtrl1.SaveData(, objTrans)
            objCtrl2.SaveData(, objTrans)
            If objCtrl3 IsNot Nothing Then objCtrl3.SaveData(, objTrans)
            If objCtrl4 IsNot Nothing Then objCtrl4.SaveData(, objTrans)

            If objCtrl5 IsNot Nothing Then objCtrl5.SaveData(, objTrans)
            If objCtrl6 IsNot Nothing Then objCtrl6.SaveData(, objTrans)
            If objCtrl7 IsNot Nothing Then objCtrl7.SaveData(, objTrans)
            If objCtrl8 IsNot Nothing Then objCtrl8.SaveData(, objTrans)
            If objCtrl9 IsNot Nothing Then objCtrl9.SaveData(, objTrans)


            ' In VB, comparing a string with Nothing treats Nothing as "", so both an unset and an
            ' empty strUnitKey skip the other-unit update.
            If strUnitKey <> Nothing Then
                UpdateOtherUnitData(intDefYear, objCtrl1.GetAcmNo, intDefYear, 1, _
                    strUnitKey, 0, 0, True, Nothing, Nothing, objTrans)
            End If

            '跟新会计确认、会计确认日期
            DB.BaseSql.DAT.BasePayMDL.UpdateMyFinalFlag(intDefYear, objCtrl1.GetAcmWordNum, _
                                                   IIf(CBAccPassFlag.Checked, "1", "0"), _
                                                   objCtrl1.GetPassDate, Nothing, "12", objSql, objConn, objTrans)

            ' Read again after the saves. Merging this with the earlier snapshot lets the budget
            ' check see rows from both before and after the save, and GetDistinctDT then reduces
            ' the merged table.
            dtAccPassFlagData = ActDataFun.GetActPayVisaDT(intDefYear, objCtrl1.GetAcmNo, intDefYear, "1", objConn, objTrans)
            '加總updateActPayVisa前後資料showActTotalDT，檢核支付帳戶科目剩餘賸額
            'updateActPayVisa前
            dtNewVisaData.Merge(dtAccPassFlagData)
            dtNewVisaData = DataTableFun.GetDistinctDT(dtNewVisaData)

            ' Appending "" turns a missing setting into an empty string, which takes the Normal
            ' branch; only the exact value "1" selects the AccPass check type.
            Dim strCheckOverBudget = Configuration.ConfigurationManager.AppSettings("CheckOverBudgetMonth") & ""
            If strCheckOverBudget = "1" Then '會計過帳才檢核
                ' The check runs before Commit, so an exception here skips the commit and ends in
                ' the Catch with "N".
                ActCheckBudget.CheckOverBudget(dtNewVisaData, EnumFun.ActBudgetCheckType.AccPass, objConn, , objTrans)

            Else
                ActCheckBudget.CheckOverBudget(dtNewVisaData, EnumFun.ActBudgetCheckType.Normal, objConn, , objTrans)
            End If

            objTrans.Commit()
            ' Which approval step follows the save depends on strModFlag: "2" runs the accounting
            ' approval and "5" the department one; any other value runs neither.
            If strModFlag = "2" Then AccPassProcess()
            If strModFlag = "5" Then DepPassProcess(Nothing, Nothing, Nothing)

            UpdateAcmReadyFlag()

            Return "Y"
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            ' Runs on both the success and failure paths, so the connection is always closed
            ' before the method returns.
            objSql.Dispose()
            objConn.Close()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Takes the same save path as UpdateEditData, but first calls SetAllCtrlVariable. On failure
    ''' it also returns the controls to their add-mode state.
    ''' </summary>
    Private Function UpdateAddData()

        Dim objConn As SqlConnection = MsDbFun.NewConn()
        Dim objSql As System.Data.SqlClient.SqlCommand
        Dim objTrans As SqlTransaction
        Dim dtNewVisaData As DataTable, dtAccPassFlagData As DataTable
        objConn.Open()
        objSql = objConn.CreateCommand
        objSql.CommandType = CommandType.Text

        objTrans = objConn.BeginTransaction
        objSql.Connection = objConn
        objSql.Transaction = objTrans
        Try
            ' Called before objCtrl1.GetAcmNo is read for the snapshot and before any control
            ' saves.
            SetAllCtrlVariable(Nothing, 1)
            dtNewVisaData = ActDataFun.GetActPayVisaDT(intDefYear, objCtrl1.GetAcmNo, intDefYear, "1", objConn, objTrans)

            objCtrl1.SaveData(, objTrans)
            objCtrl2.SaveData(, objTrans)
            If objCtrl3 IsNot Nothing Then objCtrl3.SaveData(, objTrans)
            If objCtrl4 IsNot Nothing Then objCtrl4.SaveData(, objTrans)

            If objCtrl5 IsNot Nothing Then objCtrl5.SaveData(, objTrans)
            If objCtrl6 IsNot Nothing Then objCtrl6.SaveData(, objTrans)
            If objCtrl7 IsNot Nothing Then objCtrl7.SaveData(, objTrans)
            If objCtrl8 IsNot Nothing Then objCtrl8.SaveData(, objTrans)
            If objCtrl9 IsNot Nothing Then objCtrl9.SaveData(, objTrans)


            If strUnitKey <> Nothing Then
                UpdateOtherUnitData(intDefYear, objCtrl1.GetAcmNo, intDefYear, 1, _
                    strUnitKey, 0, 0, True, Nothing, Nothing, objTrans)
            End If
            '跟新会计确认、会计确认日期
            DB.BaseSql.DAT.BasePayMDL.UpdateMyFinalFlag(intDefYear, objCtrl1.GetAcmWordNum, _
                                                   IIf(CBAccPassFlag.Checked, "1", "0"), _
                                                   objCtrl1.GetPassDate, Nothing, "12", objSql, objConn, objTrans)


            dtAccPassFlagData = ActDataFun.GetActPayVisaDT(intDefYear, objCtrl1.GetAcmNo, intDefYear, "1", objConn, objTrans)
            '加總updateActPayVisa前後資料showActTotalDT，檢核支付帳戶科目剩餘賸額
            'updateActPayVisa前
            dtNewVisaData.Merge(dtAccPassFlagData)
            dtNewVisaData = DataTableFun.GetDistinctDT(dtNewVisaData)

            Dim strCheckOverBudget = Configuration.ConfigurationManager.AppSettings("CheckOverBudgetMonth") & ""
            If strCheckOverBudget = "1" Then '過帳才檢核
                ActCheckBudget.CheckOverBudget(dtNewVisaData, EnumFun.ActBudgetCheckType.AccPass, objConn, , objTrans)

            Else
                ActCheckBudget.CheckOverBudget(dtNewVisaData, EnumFun.ActBudgetCheckType.Normal, objConn, , objTrans)
            End If

            objTrans.Commit()
            If strModFlag = "2" Then AccPassProcess()
            If strModFlag = "5" Then DepPassProcess(Nothing, Nothing, Nothing)

            UpdateAcmReadyFlag()

            Return "Y"
        Catch ex As Exception
            ' Puts each control back to the work status kept in ViewState. objCtrl1, objCtrl5 and
            ' objCtrl6 take it through strWorkStatus, objCtrl2 to objCtrl4 through SetWorkStatus,
            ' and objCtrl7 and objCtrl8 through strCtrlWorkStatus.
            objCtrl1.strWorkStatus = ViewState("strWorkStatus")
            objCtrl2.SetWorkStatus = ViewState("strWorkStatus")
            ' A step after Commit may throw; the committed transaction is not rolled back then.
            If objTrans.Connection IsNot Nothing Then objTrans.Rollback()
            If objCtrl3 IsNot Nothing Then objCtrl3.SetWorkStatus = ViewState("strWorkStatus")
            If objCtrl4 IsNot Nothing Then objCtrl4.SetWorkStatus = ViewState("strWorkStatus")
            If objCtrl5 IsNot Nothing Then objCtrl5.strWorkStatus = ViewState("strWorkStatus")
            If objCtrl6 IsNot Nothing Then objCtrl6.strWorkStatus = ViewState("strWorkStatus")
            If objCtrl7 IsNot Nothing Then objCtrl7.strCtrlWorkStatus = ViewState("strWorkStatus")
            If objCtrl8 IsNot Nothing Then objCtrl8.strCtrlWorkStatus = ViewState("strWorkStatus")

            ' BtnAddStatus is then called on each control that exists, to restore the add-mode
            ' buttons after the status reset.
            objCtrl1.BtnAddStatus()
            objCtrl2.BtnAddStatus()
            If objCtrl3 IsNot Nothing Then objCtrl3.BtnAddStatus()
            If objCtrl4 IsNot Nothing Then objCtrl4.BtnAddStatus()
            If objCtrl5 IsNot Nothing Then objCtrl5.BtnAddStatus()
            If objCtrl6 IsNot Nothing Then objCtrl6.BtnAddStatus()
            If objCtrl7 IsNot Nothing Then objCtrl7.BtnAddStatus()
            If objCtrl8 IsNot Nothing Then objCtrl8.BtnAddStatus()

            WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            objSql.Dispose()
            objConn.Close()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds a record by the number typed in the box. If the record's kind matches this page, the
    ''' sort dropdowns are set to its department, month and pass flag and the page moves to it;
    ''' otherwise the user is told which unit holds it.
    ''' </summary>
    Protected Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged

        Dim objTbl As DataTable
        Dim strSql As String
        Dim i As Integer


        If TBSearchSql.Text <> "" Then

            strSql = " SELECT  " & vbCrLf
            strSql &= "       M.acmMonth, M.acmWorkUnitNo, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)  AS acmBgtUnitNo " & vbCrLf
            strSql &= "       , M.acmEmpNo  " & vbCrLf
            strSql &= "       , (Select Top 1 kidName From actKind Where kidNum=IsNull(M.acmKidNum,'') ) As acmKidName" & vbCrLf
            ' The flag shown depends on the mode: the accounting pass flag when strModFlag is "2",
            ' otherwise the unit pass flag. A null flag reads as "0".
            If strModFlag = "2" Then
                strSql &= "                   , IsNull(M.acmPassFlag, '0') As PassFlag " & vbCrLf
            Else
                strSql &= "                   , IsNull( M.acmUnitPassFlag,'0') As PassFlag " & vbCrLf
            End If
            strSql &= "                   , M.acmKidNum " & vbCrLf
            ' Only the text before the first "-" is matched against acmWordNum; for example,
            ' "A123-2" searches for "A123". Single quotes are doubled before the value goes into
            ' the literal.
            strSql &= "       From actMain M        Where M.acmYear=" & intDefYear & _
                " And  M.acmWordNum = '" & TBSearchSql.Text.Split("-")(0).Replace("'", "''") & "'"

            ' Modes other than "2" and "3" are limited to the user's department. Mode "5" matches
            ' the budget unit, falling back to the work unit, and the other modes choose work or
            ' budget unit by strLoadSortDepFlag. Modes "2" and "3" see all units, but only
            ' unit-approved records when strShowNotUnitPass is "0".
            If strModFlag <> "2" AndAlso strModFlag <> "3" Then
                If strModFlag = "5" Then
                    strSql &= " And IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) ='" & (strDefDepNo & "").Replace("'", "''") & "'"
                Else
                    If strLoadSortDepFlag = 0 Then
                        strSql &= " And IsNull( M.acmWorkUnitNo,'') ='" & (strDefDepNo & "").Replace("'", "''") & "'"
                    Else
                        strSql &= " And IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) ='" & (strDefDepNo & "").Replace("'", "''") & "'"
                    End If
                End If

            Else
                If strShowNotUnitPass = "0" Then
                    strSql &= "  And IsNull(M.acmUnitPassFlag,'0')='1' "
                End If
            End If
            objTbl = MsDbFun.GetDbTable(strSql)

            If objTbl.Rows.Count = 0 Then
                WebMsgFun.Show("找不到 " & TBSearchSql.Text & " 該筆資料。")
            Else
                For i = 0 To objTbl.Rows.Count - 1
                    ' With intHisListFlag 9, a row owned by another employee shows a warning and
                    ' ends the loop, so nothing is selected.
                    If intHisListFlag = 9 Then
                        If Trim(objTbl.Rows(i)("acmEmpNo")) <> Trim(strDefUserNo & "") Then
                            WebMsgFun.Show("動支編號：" & TBSearchSql.Text & " 不是您本人的資料。")
                            Exit For
                        End If
                    End If
                    ' The kind number is compared case-insensitively. The first matching row is
                    ' used and the loop ends, so later rows are ignored.
                    If LCase(objTbl.Rows(i)("acmKidNum") & "") = LCase(strDefKidNum) Then
                        TBFindSql.Value = ""
                        If strLoadSortDepFlag = 0 Then
                            ' The department dropdown is matched on the same unit column that
                            ' strLoadSortDepFlag selects in the query filter.
                            DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortDep.Items, objTbl.Rows(i)("acmWorkUnitNo") & "")
                        Else
                            DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortDep.Items, objTbl.Rows(i)("acmBgtUnitNo") & "")
                        End If
                        DDLSortMonth.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortMonth.Items, objTbl.Rows(i)("acmMonth") & "")
                        DDLSortAccPassFlag.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortAccPassFlag.Items, IIf((objTbl.Rows(i)("PassFlag") & "") = "1", "1", "0"))

                        MoveToCurrentData(0, TBSearchSql.Text, TBFindSql.Value, Nothing)
                        Exit For
                    End If
                    ' Reached only when no earlier row matched and the last row does not match
                    ' either, so the message names the last row's kind.
                    If i = objTbl.Rows.Count - 1 Then
                        WebMsgFun.Show("動支編號：" & TBSearchSql.Text & " 是《" & objTbl.Rows(i)("acmKidName") & "》的資料，請至該單元尋找。")
                    End If
                Next
            End If
        End If
        ' The box is reset to its prompt text every time this handler runs, including when the
        ' input was empty.
        TBSearchSql.Text = "尋找動支編號"
    End Sub

    Protected Sub DDLSortDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortDep.SelectedIndexChanged
        LoadSortData()
    End Sub

    Protected Sub DDLSortMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortMonth.SelectedIndexChanged
        LoadSortData()
    End Sub


    ''' <summary>
    ''' The approval runs here only outside add and edit mode, only when the checkbox is enabled,
    ''' and only when this checkbox itself caused the postback. In add or edit mode, the save
    ''' methods write the flag instead.
    ''' </summary>
    Protected Sub CBAccPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAccPassFlag.CheckedChanged
        '會計確認：寫入會計確認日期
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            If CBAccPassFlag.Enabled Then
                If Request.Form(postEventSourceID) = CBAccPassFlag.UniqueID Then
                    AccPassProcess()
                    UpdateAcmReadyFlag()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes the accounting approval flag, date and memo for the current record to actPay and
    ''' actMain, and, when strSentFlag is "1", removes and re-posts the ledger rows. When
    ''' blnCloseConn is True, this method commits or rolls back, shows the error, and disposes the
    ''' command and connection. When it is False, the caller keeps the transaction and any error is
    ''' rethrown.
    ''' </summary>
    Private Sub AccPassProcess(Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        Dim blnCloseConn As Boolean = DB.BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parCn)

        Dim intAcmNo As Integer
        Dim strAccPassDate As String
        Dim objCtrl As System.Web.UI.WebControls.TextBox
        Dim strAccPassMemo As String
        Try
            intAcmNo = objCtrl1.GetAcmNo

            objCtrl = FindControl("TBAcmPassMemo")
            ' strAccPassMemo stays Nothing when the memo textbox is not found on the page.
            If objCtrl IsNot Nothing Then strAccPassMemo = objCtrl.Text


            strAccPassDate = ""
            If CBAccPassFlag.Checked Then
                objCtrl = FindControl("TBAcmPassDate")
                If objCtrl IsNot Nothing Then strAccPassDate = StrToDate(objCtrl.Text) & ""
                ' When the date box is missing, or StrToDate gives an empty result, today's date
                ' is used (Option Strict Off allows assigning a Date to this String).
                If strAccPassDate = "" Then strAccPassDate = Date.Today.Date
                '處主管襄核是會計襄核的部分條件，會計襄核有勾選，處主管襄核必要勾選
                If CBAccPassFlag.Checked Then CBSecrearyFlag.Checked = True
                ' Because of this cascade, a checked accounting box always leaves
                ' CBAcmUnitPassFlag checked before actMain is updated below.
                If CBSecrearyFlag.Checked Then CBAcmUnitPassFlag.Checked = True
            Else
                strAccPassDate = ""
                '會計襄核會儲存通過後動作，所以去掉處襄核部分的備註，不然會會重復
                If CBAcmUnitPassFlag.ToolTip.IndexOf("｜") > 0 Then
                    ' IndexOf > 0 requires the full-width separator after at least one character.
                    ' Only when the part before it ends in "-(代)" is unit approval cleared; for
                    ' example, "X-(代)｜Y" clears it.
                    Dim strTmp As String = CBAcmUnitPassFlag.ToolTip.Split("｜")(0)
                    If Right(strTmp, 4) = "-(代)" Then
                        CBAcmUnitPassFlag.Checked = False
                        CBAcmUnitPassFlag.ToolTip = ""
                    End If
                End If
            End If


            ' Removes the posted ledger rows before the flags change. If the box is checked,
            ' ChkAccExchNo below writes them again.
            If strSentFlag = "1" Then DB.ActToOldAcc.BIZ.PayVisaToAccData.DeleteAccVisaData(intDefYear, objCtrl1.GetAcmNo, , , intDefYear, "1", , , parSqlCm, parCn, parSqlTrans)

            '更新actPay的會計確認Flag、會計確認日期 
            DB.BaseSql.DAT.BasePayMDL.UpdateAccPassFlag("actPay", intDefYear, intAcmNo, intDefYear, 1, IIf(CBAccPassFlag.Checked, "1", "0"), strAccPassDate, , , strAccPassMemo, strLoginUserName, , , parCn, parSqlCm, parSqlTrans)
            '更新actMain的processChief、會計確認Flag、會計確認日期 
            '判斷actMain.acmUnitPassFlag有無被加註"(代)"
            If CBAcmUnitPassFlag.ToolTip.Replace("｜", "") = "" Then DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain", intDefYear, intAcmNo, IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strAccPassDate, strLoginUserName & "-(代)", , , , , parCn, parSqlCm, parSqlTrans)
            ' Runs after the unit-pass update above. That update writes only when the tooltip
            ' holds nothing but "｜", and it tags the user with "-(代)", the marker that the
            ' unchecked branch tests for.
            DB.BaseSql.DAT.BaseAct.UpdateAccPassFlag("actMain", intDefYear, intAcmNo, IIf(CBAccPassFlag.Checked, "1", "0"), strAccPassDate, strLoginUserName, , , , strAccPassMemo, parCn, parSqlCm, parSqlTrans)
            '提供會計是否更新項目審核狀態欄位寫入動作， 2008/10/01
            DB.BaseSql.DAT.BasePayMDL.UpdateMyFinalFlag(intDefYear, objCtrl1.GetAcmWordNum, IIf(CBAccPassFlag.Checked, "1", "0"), objCtrl1.GetPassDate, Nothing, "12", parSqlCm, parCn, parSqlTrans)

            If strSentFlag = "1" Then
                If CBAccPassFlag.Checked Then
                    '【在此將會計確認的動支資料反轉入收支帳】
                    DB.ActToOldAcc.BIZ.PayVisaToAccData.ChkAccExchNo(intDefYear, objCtrl1.GetAcmNo, 0, 0, 0, 0, 0, intDefYear, "1", 0, 0, 0, "0", "1", parSqlCm, parCn, parSqlTrans, 0)
                End If
            End If
            ' Commits only when this method owns the transaction; otherwise the caller commits.
            If blnCloseConn Then parSqlTrans.Commit()
        Catch ex As Exception
            If blnCloseConn Then
                WebMsgFun.Show(ex.Message)
                parSqlTrans.Rollback()
            Else
                ' With a caller-owned transaction, the error is passed up so that the caller's
                ' Catch decides what happens to its transaction.
                Throw ex
            End If
        Finally
            If blnCloseConn Then
                '關閉資料庫連線
                parSqlCm.Dispose()
                CloseConn(parCn)
            End If
        End Try

    End Sub


    Protected Sub CBSecrearyFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBSecrearyFlag.CheckedChanged

    End Sub
End Class
