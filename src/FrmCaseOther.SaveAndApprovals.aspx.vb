' Saves an edited or new payment case and drives its approval flags for this page. UpdateEditData
' and UpdateAddData share one flow. They open a transaction, read the pay visa rows, call SaveData
' on every control object that exists, sync merged units and update the final flag. They then read
' the visa rows again, check the combined rows against the budget and commit. The accounting or
' department pass step runs only after that commit, outside the transaction. The search box and
' the pass checkboxes reuse AccPassProcess, DepPassProcess and UpdateAcmReadyFlag to locate a case
' and change its approval state outside add/edit mode.
Option Strict Off
Option Explicit On


Imports System.Data.SqlClient
Imports System.Web.UI.WebControls


Imports ToolsFun

Imports DB.BaseSql
Imports DB.ActToOldAcc
Imports DB.ActToOldAcc.BIZ
Imports TM.Controller
Imports BL.ActBudgetCheck.Biz

Imports DB.BaseSql.DAT
Imports ToolsFun.WebDDListFun
Imports DB.Base

Partial Public Class FrmCaseOther
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Returns "Y" when the save, budget check, commit and post-commit approval steps all succeed,
    ''' and "N" after showing the exception message. Finally always disposes the command and closes
    ''' the connection, whichever path is taken.
    ''' </summary>
    Private Function UpdateEditData() As String
        Dim sqlCn As SqlClient.SqlConnection
        Dim sqlCmd As SqlCommand
        Dim sqlTrans As SqlTransaction

        sqlCn = MsDbFun.NewConn
        sqlCn.Open()
        sqlCmd = sqlCn.CreateCommand()
        sqlCmd.CommandType = Data.CommandType.Text
        ' The transaction starts before the first read, so the snapshot below and every later save
        ' and check share one connection and transaction.
        sqlTrans = sqlCn.BeginTransaction()
        sqlCmd.Connection = sqlCn
        sqlCmd.Transaction = sqlTrans
        Try
            Dim acmDt0, acmDt1 As DataTable
            ' This snapshot holds the visa rows as they were before saving. Merging it with the
            ' post-save read lets the budget check see rows the save changed or removed, not only
            ' the rows left afterwards.
            acmDt0 = ActDataFun.GetActPayVisaDT(intDefYear, objCtrl1.GetAcmNo, intDefYear, 1, sqlCn, sqlTrans)

            If strSentFlag = "1" Then
                ' Only cases already sent (strSentFlag "1") have their accounting visa data
                ' removed here, within this method's transaction, so a failed edit keeps them.
                PayVisaToAccData.DeleteAccVisaData(intDefYear, objCtrl1.GetAcmNo, 0, 0, intDefYear, 1, 0, 0, sqlCmd, sqlCn, sqlTrans)
            End If

            ' objCtrl1 and objCtrl2 are saved unconditionally, so they must be set. Controls 3 to
            ' 9 are saved only when present, in this fixed order, all on the same transaction.
            objCtrl1.SaveData(Nothing, sqlTrans)
            objCtrl2.SaveData(Nothing, sqlTrans)
            If Not objCtrl3 Is Nothing Then
                objCtrl3.SaveData(Nothing, sqlTrans)
            End If
            If Not objCtrl4 Is Nothing Then
                objCtrl4.SaveData(Nothing, sqlTrans)
            End If
            If Not objCtrl5 Is Nothing Then
                objCtrl5.SaveData(, sqlTrans)
            End If
            If Not objCtrl6 Is Nothing Then
                objCtrl6.SaveData(Nothing, sqlTrans)
            End If
            If Not objCtrl7 Is Nothing Then
                objCtrl7.SaveData(, sqlTrans)
            End If
            If Not objCtrl8 Is Nothing Then
                objCtrl8.SaveData(, sqlTrans)
            End If
            If Not objCtrl9 Is Nothing Then
                objCtrl9.SaveData(Nothing, sqlTrans)
            End If
            '其他合併單位同步資料
            If strUnitKey <> Nothing Then
                ' strUnitKey <> Nothing is a string comparison against the empty string, so both
                ' an empty key and a null key skip the merged-unit sync.
                UpdateOtherUnitData(intDefYear, objCtrl1.GetAcmNo, intDefYear, 1, strUnitKey, 0, 0, True, Nothing, Nothing, sqlTrans)
            End If

            ' The final flag is "1" when the accounting pass box is checked, otherwise "0", paired
            ' with the pass date from objCtrl1.
            BasePayMDL.UpdateMyFinalFlag(intDefYear, objCtrl1.GetAcmWordNum, IIf(CBAccPassFlag.Checked, "1", "0"), objCtrl1.GetPassDate, Nothing, "12", sqlCmd, sqlCn, sqlTrans)

            acmDt1 = ActDataFun.GetActPayVisaDT(intDefYear, objCtrl1.GetAcmNo, intDefYear, 1, sqlCn, sqlTrans)
            ' Combines the pre-save and post-save visa rows into one table, then applies
            ' GetDistinctDT to it before the budget check.
            acmDt0.Merge(acmDt1)

            acmDt0 = DataTableFun.GetDistinctDT(acmDt0)

            ' 檢查超過預算
            Dim strCheckOverBudgetMonth As String
            ' Appending "" turns a missing CheckOverBudgetMonth setting into an empty string. Only
            ' the exact value "1" picks the monthly check; anything else, including no setting,
            ' picks the total-budget check.
            strCheckOverBudgetMonth = System.Configuration.ConfigurationManager.AppSettings("CheckOverBudgetMonth") & ""
            If strCheckOverBudgetMonth = "1" Then
                ' The budget check runs inside the open transaction before Commit. If it throws,
                ' Commit is skipped and the method returns "N".
                ActCheckBudget.CheckOverBudget(acmDt0, EnumFun.ActBudgetCheckType.PayMonthBudget, sqlCn, Nothing, sqlTrans)
            Else
                ActCheckBudget.CheckOverBudget(acmDt0, EnumFun.ActBudgetCheckType.PayTotalBudget, sqlCn, Nothing, sqlTrans)
            End If
            sqlTrans.Commit()


            ' Mode "2" runs the accounting pass and mode "5" the department pass, each with no
            ' transaction passed in. An exception here still returns "N", even though the save
            ' above is already committed.
            If strModFlag = "2" Then
                AccPassProcess()
            ElseIf strModFlag = "5" Then  ' 科室通過
                DepPassProcess(Nothing, Nothing, Nothing)
            End If
            UpdateAcmReadyFlag()
            Return "Y"

        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            sqlCmd.Dispose()
            sqlCn.Close() : sqlCn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Same save, budget-check and commit flow as UpdateEditData, with two differences. It first
    ''' calls SetAllCtrlVariable(Nothing, 1), and it never deletes accounting visa data. On failure
    ''' it also puts the controls back into add mode before reporting.
    ''' </summary>
    Private Function UpdateAddData()
        Dim sqlCn As SqlClient.SqlConnection
        Dim sqlCmd As SqlCommand
        Dim sqlTrans As SqlTransaction

        sqlCn = MsDbFun.NewConn
        sqlCn.Open()
        sqlCmd = sqlCn.CreateCommand()
        sqlCmd.CommandType = Data.CommandType.Text
        sqlTrans = sqlCn.BeginTransaction()
        sqlCmd.Connection = sqlCn
        sqlCmd.Transaction = sqlTrans
        Try

            SetAllCtrlVariable(Nothing, 1)

            Dim acmDt0, acmDt1 As DataTable
            acmDt0 = ActDataFun.GetActPayVisaDT(intDefYear, objCtrl1.GetAcmNo, intDefYear, 1, sqlCn, sqlTrans)


            objCtrl1.SaveData(Nothing, sqlTrans)
            objCtrl2.SaveData(Nothing, sqlTrans)
            If Not objCtrl3 Is Nothing Then
                objCtrl3.SaveData(Nothing, sqlTrans)
            End If
            If Not objCtrl4 Is Nothing Then
                objCtrl4.SaveData(Nothing, sqlTrans)
            End If
            If Not objCtrl5 Is Nothing Then
                objCtrl5.SaveData(, sqlTrans)
            End If
            If Not objCtrl6 Is Nothing Then
                objCtrl6.SaveData(Nothing, sqlTrans)
            End If
            If Not objCtrl7 Is Nothing Then
                objCtrl7.SaveData(, sqlTrans)
            End If
            If Not objCtrl8 Is Nothing Then
                objCtrl8.SaveData(, sqlTrans)
            End If
            If Not objCtrl9 Is Nothing Then
                objCtrl9.SaveData(Nothing, sqlTrans)
            End If
            '其他合併單位同步資料
            If strUnitKey <> Nothing Then
                UpdateOtherUnitData(intDefYear, objCtrl1.GetAcmNo, intDefYear, 1, strUnitKey, 0, 0, True, Nothing, Nothing, sqlTrans)
            End If

            BasePayMDL.UpdateMyFinalFlag(intDefYear, objCtrl1.GetAcmWordNum, IIf(CBAccPassFlag.Checked, "1", "0"), objCtrl1.GetPassDate, Nothing, "12", sqlCmd, sqlCn, sqlTrans)

            acmDt1 = ActDataFun.GetActPayVisaDT(intDefYear, objCtrl1.GetAcmNo, intDefYear, 1, sqlCn, sqlTrans)
            acmDt0.Merge(acmDt1)

            acmDt0 = DataTableFun.GetDistinctDT(acmDt0)

            ' 檢查超過預算
            Dim strCheckOverBudgetMonth As String
            strCheckOverBudgetMonth = System.Configuration.ConfigurationManager.AppSettings("CheckOverBudgetMonth") & ""
            If strCheckOverBudgetMonth = "1" Then
                ActCheckBudget.CheckOverBudget(acmDt0, EnumFun.ActBudgetCheckType.PayMonthBudget, sqlCn, Nothing, sqlTrans)
            Else
                ActCheckBudget.CheckOverBudget(acmDt0, EnumFun.ActBudgetCheckType.PayTotalBudget, sqlCn, Nothing, sqlTrans)
            End If

            sqlTrans.Commit()

            If strModFlag = "2" Then
                AccPassProcess()
            ElseIf strModFlag = "5" Then  '科室通過
                DepPassProcess(Nothing, Nothing, Nothing)
            End If

            UpdateAcmReadyFlag()
            Return "Y"

        Catch ex As Exception

            ' Each present control gets the work status kept in ViewState("strWorkStatus") back,
            ' and BtnAddStatus is re-applied afterwards. Controls 5 and 6 take it through
            ' strWorkStatus, 7 and 8 through strCtrlWorkStatus, and the rest through
            ' SetWorkStatus.
            objCtrl1.strWorkStatus = Me.ViewState("strWorkStatus")
            objCtrl2.SetWorkStatus = Me.ViewState("strWorkStatus")
            ' A step after Commit may throw; the committed transaction is not rolled back then.
            If sqlTrans.Connection IsNot Nothing Then sqlTrans.Rollback()

            If Not objCtrl3 Is Nothing Then
                objCtrl3.SetWorkStatus = Me.ViewState("strWorkStatus")
            End If
            If Not objCtrl4 Is Nothing Then
                objCtrl4.SetWorkStatus = Me.ViewState("strWorkStatus")
            End If

            If Not objCtrl5 Is Nothing Then
                objCtrl5.strWorkStatus = Me.ViewState("strWorkStatus")
            End If
            If Not objCtrl6 Is Nothing Then
                objCtrl6.strWorkStatus = Me.ViewState("strWorkStatus")
            End If
            If Not objCtrl7 Is Nothing Then
                objCtrl7.strCtrlWorkStatus = Me.ViewState("strWorkStatus")
            End If

            If Not objCtrl8 Is Nothing Then
                objCtrl8.strCtrlWorkStatus = Me.ViewState("strWorkStatus")
            End If
            objCtrl1.BtnAddStatus()
            objCtrl2.BtnAddStatus()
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

            ToolsFun.WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            sqlCmd.Dispose()
            sqlCn.Close() : sqlCn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Finds a case by the typed word number and moves the page to it. Only the text before the
    ''' first "-" is used, with single quotes doubled, so "A12-3" searches acmWordNum 'A12'.
    ''' </summary>
    Protected Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        If TBSearchSql.Text <> "" Then
            Dim strSql As String

            strSql = " SELECT  " & vbCrLf & _
                     "       M.acmMonth, M.acmWorkUnitNo, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)  AS acmBgtUnitNo " & vbCrLf & _
                     "       , M.acmEmpNo  " & vbCrLf & _
                     "       , (Select Top 1 kidName From actKind Where kidNum=IsNull(M.acmKidNum,'') ) As acmKidName" & vbCrLf

            ' In mode "2" PassFlag comes from the accounting pass column; in every other mode it
            ' comes from the unit pass column.
            If strModFlag = "2" Then ' 會計部確認審核
                strSql = strSql & _
                         "                   , IsNull(M.acmPassFlag, '0') As PassFlag " & vbCrLf
            Else
                strSql = strSql & _
                         "                   , IsNull( M.acmUnitPassFlag,'0') As PassFlag " & vbCrLf
            End If
            strSql = strSql & _
                     "                   , M.acmKidNum " & vbCrLf & _
                     "       From actMain M " & _
                     "       Where M.acmYear=" & intDefYear & " And  M.acmWordNum = '" & Replace(Split(TBSearchSql.Text, "-")(0), "'", "''") & "'"

            ' Modes "2" and "3" search every unit and, when strShowNotUnitPass is "0", only
            ' unit-passed cases. Mode "5" limits the search to the user's budget unit. Other modes
            ' limit it to the work unit or the budget unit, depending on strLoadSortDepFlag.
            If strModFlag <> "2" And strModFlag <> "3" Then
                If strModFlag = "5" Then  ' 科室確認審核
                    strSql = strSql & " And IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) ='" & Replace(strDefDepNo, "'", "''") & "'"
                Else
                    If strLoadSortDepFlag = 0 Then
                        strSql = strSql & " And IsNull( M.acmWorkUnitNo,'') ='" & Replace(strDefDepNo, "'", "''") & "'"
                    Else
                        strSql = strSql & " And IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) ='" & Replace(strDefDepNo, "'", "''") & "'"
                    End If
                End If
            Else
                If strShowNotUnitPass = "0" Then
                    strSql = strSql & _
                             "  And IsNull(M.acmUnitPassFlag,'0')='1' "
                End If
            End If


            Dim sqlDt As DataTable = MsDbFun.GetDbTable(strSql)

            If sqlDt.Rows.Count <= 0 Then
                ToolsFun.WebMsgFun.Show("找不到 " & TBSearchSql.Text & " 該筆資料。")
            Else
                Dim intI As Integer
                For intI = 0 To sqlDt.Rows.Count - 1

                    ' With intHisListFlag 9, a row whose employee number differs from the current
                    ' user stops the search with a message, so the page never moves to another
                    ' user's case.
                    If intHisListFlag = 9 Then  ' 資料列
                        If Trim(sqlDt.Rows(intI).Item("acmEmpNo")) <> Trim(strDefUserNo & "") Then
                            ToolsFun.WebMsgFun.Show("動支編號：" & TBSearchSql.Text & " 不是您本人的資料。")
                            Exit For
                        End If
                    End If

                    ' The first row whose kind matches this page's kind, compared
                    ' case-insensitively, sets the department, month and pass-flag sort lists to
                    ' that case's values before MoveToCurrentData. The department list follows the
                    ' same work unit or budget unit rule as the query.
                    If LCase(sqlDt.Rows(intI).Item("acmKidNum") & "") = LCase(strDefKidNum) Then

                        TBFindSql.Value = ""

                        If strLoadSortDepFlag = 0 Then
                            DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortDep.Items, sqlDt.Rows(intI).Item("acmWorkUnitNo") & "", False)
                        Else
                            DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortDep.Items, sqlDt.Rows(intI).Item("acmBgtUnitNo") & "", False)
                        End If

                        DDLSortMonth.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortMonth.Items, sqlDt.Rows(intI).Item("acmMonth") & "", False)

                        ' Any PassFlag other than "1", including an empty one, selects the "0"
                        ' entry of the pass-flag list.
                        DDLSortAccPassFlag.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortAccPassFlag.Items, IIf(sqlDt.Rows(intI).Item("PassFlag") & "" = "1", "1", "0"), False)

                        MoveToCurrentData(0, TBSearchSql.Text, TBFindSql.Value, Nothing)
                        Exit For
                    End If

                    ' Reached only when no earlier row matched this page's kind. The message then
                    ' names the kind of the last row so the user knows which page holds the case.
                    If intI = sqlDt.Rows.Count - 1 Then
                        ToolsFun.WebMsgFun.Show("動支編號：" & TBSearchSql.Text & " 是《" & sqlDt.Rows(intI).Item("acmKidName") & "》的資料，請至該單元尋找。")
                    End If
                Next
            End If

        End If
        ' The box is reset to its prompt text after every change, including when the text was
        ' empty.
        TBSearchSql.Text = "尋找動支編號"
    End Sub

    ''' <summary>
    ''' Changing the department or month filter reloads the sorted list through LoadSortData.
    ''' </summary>
    Protected Sub DDLSortDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortDep.SelectedIndexChanged
        LoadSortData()
    End Sub

    Protected Sub DDLSortMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortMonth.SelectedIndexChanged
        LoadSortData()
    End Sub

    Protected Sub CBAccPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAccPassFlag.CheckedChanged
        If Me.ViewState("strWorkStatus") <> "add" And Me.ViewState("strWorkStatus") <> "edit" Then
            ' CheckedChanged can also be raised on postbacks started by other controls. Checking
            ' the post event source means only the checkbox's own click runs the accounting pass,
            ' and never in add or edit mode.
            If CBAccPassFlag.Enabled = True And Request.Form(postEventSourceID) = CBAccPassFlag.UniqueID Then

                AccPassProcess()
                UpdateAcmReadyFlag()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the accounting pass checkbox to the case. When ChecMSDbCon returns True the method
    ''' commits, shows errors, rolls back and closes the connection itself. Otherwise it rethrows to
    ''' the caller and leaves its objects open.
    ''' </summary>
    Private Sub AccPassProcess(Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, _
                        Optional ByVal parCn As SqlClient.SqlConnection = Nothing, _
                        Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim TBtmp As TextBox
        Dim bolChkCn As Boolean
        bolChkCn = BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parCn)

        Try

            Dim intAcmNo As Integer = objCtrl1.GetAcmNo
            Dim strAcmPassMemo As String
            TBtmp = CType(Me.FindControl("TBAcmPassMemo"), TextBox)
            If Not TBtmp Is Nothing Then
                strAcmPassMemo = TBtmp.Text
            End If

            ' An approved case takes its date from TBAcmPassDate, or today's date when that box is
            ' missing or empty. Approval then cascades: accounting pass sets the secretary flag,
            ' and the secretary flag sets the unit pass flag.
            Dim strAcmPassDate As String = ""
            If CBAccPassFlag.Checked Then
                TBtmp = CType(Me.FindControl("TBAcmPassDate"), TextBox)
                If Not TBtmp Is Nothing Then
                    strAcmPassDate = WebDateFun.StrToDate(TBtmp.Text)
                End If
                If strAcmPassDate = "" Then
                    strAcmPassDate = Date.Today.Date
                End If
                If CBAccPassFlag.Checked Then
                    CBSecrearyFlag.Checked = True
                End If
                If CBSecrearyFlag.Checked Then
                    CBAcmUnitPassFlag.Checked = True
                End If
            Else
                ' On un-approval the date is cleared. The unit pass is also cleared when the part
                ' of its tooltip before "｜" ends with "-(代)", such as "X-(代)｜Y". That suffix marks
                ' a unit pass written on the unit's behalf by the update below, so only such
                ' passes are undone here.
                strAcmPassDate = ""
                '主導權是在科室
                If CBAcmUnitPassFlag.ToolTip.IndexOf("｜") > 0 Then
                    Dim strTmp As String = CBAcmUnitPassFlag.ToolTip.Split("｜")(0)
                    If Right(strTmp, 4) = "-(代)" Then
                        CBAcmUnitPassFlag.Checked = False
                        CBAcmUnitPassFlag.ToolTip = ""
                    End If
                End If
            End If

            ' Already-sent cases lose their accounting visa data before the pass flags change.
            ' Approved ones get it written again by ChkAccExchNo further down.
            If strSentFlag = "1" Then
                Call PayVisaToAccData.DeleteAccVisaData(intDefYear, objCtrl1.GetAcmNo, 0, 0, intDefYear, 1, 0, 0, parSqlCm, parCn, parSqlTrans)
            End If

            DB.BaseSql.DAT.BasePayMDL.UpdateAccPassFlag("actPay", intDefYear, intAcmNo, intDefYear, 1 _
                               , IIf(CBAccPassFlag.Checked, "1", "0") _
                               , strAcmPassDate, -1 _
                               , 0 _
                               , strAcmPassMemo, strLoginUserName, -1, 0, parCn, parSqlCm, parSqlTrans)

            ' The unit pass flag is written only when the tooltip holds nothing but "｜"
            ' characters. It then records the login user with the "-(代)" suffix that the
            ' un-approval branch above looks for.
            If CBAcmUnitPassFlag.ToolTip.Replace("｜", "") = "" Then
                DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain", intDefYear, intAcmNo, IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strAcmPassDate, strLoginUserName & "-(代)", 0, -1, -1, _
                                         Nothing, parCn, parSqlCm, parSqlTrans)
            End If

            DB.BaseSql.DAT.BaseAct.UpdateAccPassFlag("actMain", intDefYear, intAcmNo, IIf(CBAccPassFlag.Checked, "1", "0") _
                        , strAcmPassDate, strLoginUserName, -1, -1, -1, _
                        strAcmPassMemo, parCn, parSqlCm, parSqlTrans)


            DB.BaseSql.DAT.BasePayMDL.UpdateMyFinalFlag(intDefYear, objCtrl1.GetAcmWordNum, IIf(CBAccPassFlag.Checked, "1", "0"), objCtrl1.GetPassDate, Nothing, "12", parSqlCm, parCn, parSqlTrans)

            ' Only cases that were already sent and are now approved have their data exported
            ' again through ChkAccExchNo.
            If strSentFlag = "1" Then  '若已匯入
                '如果是審核通過，則寫出當月撥款單至舊表
                If CBAccPassFlag.Checked Then
                    PayVisaToAccData.ChkAccExchNo(intDefYear, objCtrl1.GetAcmNo, 0, 0, 0, 0, 0, _
                                                  intDefYear, 1, 0, 0, 0, "0", "1", parSqlCm, parCn, parSqlTrans, 0)
                End If
            End If

            ' Commit runs only when this method owns the transaction; a caller that passed its own
            ' commits it itself.
            If bolChkCn Then parSqlTrans.Commit()
        Catch ex As Exception
            If bolChkCn Then
                ToolsFun.WebMsgFun.Show(ex.Message)
                parSqlTrans.Rollback()
            Else
                Throw ex
            End If
        Finally
            If bolChkCn Then
                parSqlCm.Dispose()
                ToolsFun.MsDbFun.CloseConn(parCn)
            End If
        End Try

    End Sub

    Protected Sub CBSecrearyFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBSecrearyFlag.CheckedChanged


    End Sub


    ''' <summary>
    ''' Uses the same guard as the accounting pass box: not in add or edit mode, the box is enabled,
    ''' and it started the postback. It then runs the department pass and refreshes the ready flag.
    ''' </summary>
    Protected Sub CBAcmUnitPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAcmUnitPassFlag.CheckedChanged
        If Me.ViewState("strWorkStatus") <> "add" And Me.ViewState("strWorkStatus") <> "edit" Then
            If CBAcmUnitPassFlag.Enabled = True And Request.Form(postEventSourceID) = CBAcmUnitPassFlag.UniqueID Then

                DepPassProcess(Nothing, Nothing, Nothing)
                UpdateAcmReadyFlag()

            End If
        End If
    End Sub

End Class
