' Handles the case grid's paging, sorting and header/row link buttons, checks the case-application
' form before saving, and deletes a case with its related data in one transaction. Paging and
' sorting both reload rows through BindGrid1Data with -1 and empty arguments. The sort order is
' kept in the hidden field TBOrderTxt between postbacks. ViewState("strWorkStatus") values "add",
' "edit" and "search" block paging and disable row link buttons. CheckAllInputData returns "OK" or
' a numbered error list, and may correct some inputs in place. UpdateDeleteData returns "Y" after
' commit or "N" after rollback.
Imports System.Math 
Imports System.Data.SqlClient 
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices 
Imports System.Web
Imports System.Web.UI.WebControls
Imports DB.BaseSql.DAT 
Imports DB.AttItems.DAT
Imports ToolsFun.WebDateFun
Imports ToolsFun.WebMsgFun
Imports ToolsFun.MsDbFun 

Partial Public Class FrmCaseApply
    Inherits System.Web.UI.Page

    Protected Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        ' Paging is ignored while a record is being added, edited or searched, so the grid stays
        ' on its current page during those modes.
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" AndAlso ViewState("strWorkStatus") <> "search" Then
            BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
            DataGrid1.DataBind()
            ' The requested page is clamped to the last page after rebinding, e.g. NewPageIndex 5
            ' with PageCount 3 gives CurrentPageIndex 2, so a shrunken result set never leaves the
            ' index past the end.
            If (DataGrid1.PageCount - 1) >= e.NewPageIndex Then
                DataGrid1.CurrentPageIndex = e.NewPageIndex
            Else
                DataGrid1.CurrentPageIndex = DataGrid1.PageCount - 1
            End If
        End If
    End Sub

    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim Col_idx As Integer
        Dim strOrderTxt As String
        Dim strSymbol As String

        ' Toggle rule: a new column, or an empty stored order, starts ascending; clicking the
        ' stored column again flips it. For example "acmNo ASC" becomes "acmNo DESC" with ▼, and
        ' the next click gives "acmNo ASC" again because "DESC" contains no "ASC". The column test
        ' is a substring match on the stored text.
        If TBOrderTxt.Value = "" Then
            strOrderTxt = e.SortExpression + " ASC"
            strSymbol = "▲"
        Else
            If TBOrderTxt.Value.IndexOf(e.SortExpression) >= 0 Then
                If TBOrderTxt.Value.IndexOf("ASC") > 0 Then
                    strOrderTxt = e.SortExpression + " DESC"
                    strSymbol = "▼"
                Else
                    strOrderTxt = e.SortExpression + " ASC"
                    strSymbol = "▲"
                End If
            Else
                strOrderTxt = e.SortExpression + " ASC"
                strSymbol = "▲"
            End If
        End If

        ' Both arrows are first stripped from every header, and only the clicked column gets the
        ' new one, so at most one header shows a direction.
        For Col_idx = 0 To DataGrid1.Columns.Count - 1
            DataGrid1.Columns(Col_idx).HeaderText = Replace(DataGrid1.Columns(Col_idx).HeaderText, "▼", "")
            DataGrid1.Columns(Col_idx).HeaderText = Replace(DataGrid1.Columns(Col_idx).HeaderText, "▲", "")
            If DataGrid1.Columns(Col_idx).SortExpression = e.SortExpression Then DataGrid1.Columns(Col_idx).HeaderText += strSymbol
        Next

        ' The new order is saved in the hidden field before rebinding so that the next header
        ' click can compare against it.
        TBOrderTxt.Value = strOrderTxt
        BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    '上一筆,下一筆用的
    Private Sub GetCurrentIndex()
        ' Page and row are kept in ViewState so they survive postbacks; SelectedIndex is -1 when
        ' no row is selected.
        ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

    '清除DataGrid的索引值
    Private Sub ClearGrid1Index()
        ' Page 0 with SelectedIndex -1 means the first page with nothing selected.
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    '設定Header裡的LinkButton
    Private Sub DisableGrid1Caption(ByVal parStatus As Boolean, Optional ByVal parBColIndex As Integer = 1)
        Dim intCnt As Integer
        With DataGrid1
            ' The row at index 1 of the grid's first child control is treated as the header.
            ' Starting at parBColIndex (default 1, skipping the first cell), each cell's first
            ' control is disabled as a LinkButton.
            For intCnt = parBColIndex To .Controls(0).Controls(1).Controls.Count - 1  'Header
                Try
                    ' DirectCast throws when a cell has no controls or its first control is not a
                    ' LinkButton; the empty Catch skips such cells.
                    DirectCast(.Controls(0).Controls(1).Controls(intCnt).Controls(0), LinkButton).Enabled = False
                Catch ex As Exception

                End Try
            Next
        End With
    End Sub

    '設定第一個儲存格為LinkButton控制項
    Private Sub DisableGrid1LinkBtn()
        Dim intCnt As Integer
        With DataGrid1
            ' The first cell of every data row must hold a LinkButton as its first control, or
            ' DirectCast throws. Rows can be clicked only outside add, edit and search mode.
            For intCnt = 0 To .Items.Count - 1
                If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" AndAlso ViewState("strWorkStatus") <> "search" Then
                    DirectCast(.Items(intCnt).Cells(0).Controls(0), LinkButton).Enabled = True
                Else
                    DirectCast(.Items(intCnt).Cells(0).Controls(0), LinkButton).Enabled = False
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Each failed check appends "n.message", counted by intCnt and separated by vbCrLf, giving
    ''' e.g. "1.…" then "2.…" on the next line. Some checks repair the input instead of failing: the
    ''' memo is filled from the subject, the amount is synced to a single budget row, and the
    ''' secretary flag follows the accounting flag.
    ''' </summary>
    Private Function CheckAllInputData()
        Dim strErrMsg As String
        Dim bolcheck As Boolean = False
        Dim dtTmp As DataTable
        Dim strWorkDepDef As String = ""
        Dim objCtrl As TextBox
        Dim chkBox As CheckBox
        Dim intCnt As Integer = 0
        Dim strSql As String = ""
        Dim strSubMemo As String
        Dim cn As SqlConnection
        Dim mytr As SqlTransaction

        ' When a previous number is entered, it is looked up by acmWordNum within intDefYear, with
        ' quotes doubled. A missing budget unit falls back to the work unit, and an empty top
        ' number falls back to the word number.
        If TBAcmTopWordNum.Text <> "" Then
            strSql = " Select acmWordNum , IsNull(NullIF(acmTopWordNum,''), acmWordNum) as acmTopWordNum , acmNo " & vbCrLf &
            "               , IsNull(acmBgtUnitNo, acmWorkUnitNo) As acmBgtUnitNo, BD.dptName As BgtDepName " & vbCrLf &
            "               , acmWorkUnitNo, WD.dptName As WorkDepName " & vbCrLf &
            "               , M.acmKidNum " & vbCrLf &
            "         From actMain M " & vbCrLf &
            "               Left Join codDepartName BD On BD.dptCode = IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) " & vbCrLf &
            "               Left Join codDepartName WD On WD.dptCode = M.acmWorkUnitNo " & vbCrLf &
            "       Where acmYear=" & intDefYear & " And acmWordNum='" & Replace(TBAcmTopWordNum.Text, "'", "''") & "'"

            dtTmp = GetDbTable(strSql)
            If dtTmp.Rows.Count <= 0 Then
                If strErrMsg <> "" Then strErrMsg += vbCrLf
                intCnt = intCnt + 1
                strErrMsg += intCnt & ".補原動支號錯誤，請重新輸入。"
            Else
                If objCtrl2 IsNot Nothing Then
                    strWorkDepDef = objCtrl2.GetBgtDep()
                End If
                ' The work unit must match DDLWorkDep. The budget unit is compared only when
                ' objCtrl2 supplies a non-empty one. Because of ElseIf, only the first mismatch is
                ' reported.
                If (dtTmp.Rows(0).Item("acmWorkUnitNo") & "") <> DDLWorkDep.SelectedValue Then
                    If strErrMsg <> "" Then strErrMsg += vbCrLf
                    intCnt = intCnt + 1
                    strErrMsg += intCnt & ".補原動支承辦單位(" & dtTmp.Rows(0).Item("WorkDepName") & "" & ") 和此筆補簽的承辦單位不同，請重新輸入。"
                ElseIf strWorkDepDef <> "" AndAlso (dtTmp.Rows(0).Item("acmBgtUnitNo") & "") <> strWorkDepDef Then
                    If strErrMsg <> "" Then strErrMsg += vbCrLf
                    intCnt = intCnt + 1
                    strErrMsg += intCnt & ".補原動支預算單位(" & dtTmp.Rows(0).Item("BgtDepName") & "" & ") 和此筆補簽的預算單位不同，請重新輸入。"
                Else
                    ' On a match, the tooltip keeps the top word number, and both TBAcmNoPrv and
                    ' intDefAcmNoPrv receive the found acmNo.
                    TBAcmTopWordNum.ToolTip = dtTmp.Rows(0).Item("acmTopWordNum")
                    objCtrl = DirectCast(FindControl("TBAcmNoPrv"), TextBox)
                    If objCtrl IsNot Nothing Then
                        objCtrl.Text = dtTmp.Rows(0).Item("acmNo")
                    End If
                    intDefAcmNoPrv = dtTmp.Rows(0).Item("acmNo")
                End If
            End If
        Else
            ' An empty previous-number box clears the tooltip, TBAcmNoPrv and intDefAcmNoPrv, so
            ' no stale link remains.
            TBAcmTopWordNum.ToolTip = ""
            objCtrl = DirectCast(FindControl("TBAcmNoPrv"), TextBox)
            If objCtrl IsNot Nothing Then
                objCtrl.Text = ""
            End If
            intDefAcmNoPrv = 0
        End If
        '檢查承辦人員
        If TBEmpName.Text = "" Then
            If strErrMsg <> "" Then
                strErrMsg += vbCrLf
            End If
            intCnt = intCnt + 1
            strErrMsg += intCnt & ".請輸入承辦人員。"
        End If

        '檢查事由主旨
        strSubMemo = ""
        ' FindControl returns Nothing when the page layout lacks the control, and the check is
        ' then skipped.
        objCtrl = DirectCast(FindControl("TBAcmSubMemo"), TextBox)
        If objCtrl IsNot Nothing Then
            If objCtrl.Text = "" Then
                If strErrMsg <> "" Then
                    strErrMsg += vbCrLf
                End If
                intCnt = intCnt + 1
                strErrMsg += intCnt & ".請輸入事由(名稱)。"
            Else
                strSubMemo = Trim(objCtrl.Text)
            End If
        End If
        ' A blank memo is filled from the trimmed subject; only when both are empty is an error
        ' added.
        objCtrl = DirectCast(FindControl("TBAcmMemo"), TextBox)
        If objCtrl IsNot Nothing Then
            If Trim(objCtrl.Text) = "" Then
                If strSubMemo <> "" Then
                    objCtrl.Text = strSubMemo
                Else
                    If strErrMsg <> "" Then
                        strErrMsg += vbCrLf
                    End If
                    intCnt = intCnt + 1
                    strErrMsg += intCnt & ".請輸入事由。"
                End If
            End If
        End If

        objCtrl = DirectCast(FindControl("TBAcmRequireDate"), TextBox)
        If objCtrl IsNot Nothing Then
            ' A blank requirement date is allowed; only text that StrToDate cannot convert, as
            ' tested here, adds an error.
            If objCtrl.Text <> "" Then
                If StrToDate(objCtrl.Text, 0) = "" Then
                    If strErrMsg <> "" Then
                        strErrMsg += vbCrLf
                    End If
                    intCnt = intCnt + 1
                    strErrMsg += intCnt & ".需求日期格式不正確。(範例：99/01/01)"
                End If
            End If
        End If

        '產品的金額與總金額相等
        If objCtrl1 IsNot Nothing Then
            ' Commas are stripped before Val compares amounts. If objCtrl2 has exactly one row,
            ' the amount is overwritten instead of rejected: "1,200" against a product total of
            ' 1500 sets TBAcmMoney and row 0 to 1500. With more rows, the mismatch is an error.
            If Val(Replace(TBAcmMoney.Text, ",", "")) <> Val(objCtrl1.GetProdTotalMoney) Then
                If objCtrl2.GetGrid2Cnt = 1 Then
                    TBAcmMoney.Text = Val(objCtrl1.GetProdTotalMoney)
                    objCtrl2.SetGrid2Money(0, Val(TBAcmMoney.Text))
                Else
                    If strErrMsg <> "" Then
                        strErrMsg += vbCrLf
                    End If
                    intCnt = intCnt + 1
                    strErrMsg += intCnt & ".簽證金額與請購金額不相等。"
                End If
            End If
        End If

        '檢查單位主管審核日期
        If Trim(TBAcmMarkDate.Text) <> "" Then
            If StrToDate(TBAcmMarkDate.Text, 0) Is Nothing Then
                If strErrMsg <> "" Then
                    strErrMsg += vbCrLf
                End If
                intCnt = intCnt + 1
                strErrMsg += intCnt & ".請示日期日期格式錯誤。"
            End If
        End If

        ' The secretary flag is silently checked whenever the accounting pass flag is checked.
        If CBAccPassFlag.Checked = True Then
            CBSecrearyFlag.Checked = True
        End If

        ' Petty cash combined with automatic temporary payment is rejected, but only when both
        ' checkboxes exist on the page.
        chkBox = DirectCast(FindControl("CBAllowanceFlag"), CheckBox)
        If chkBox IsNot Nothing Then
            If chkBox.Checked = True Then
                chkBox = DirectCast(FindControl("CBAutoTempPay"), CheckBox)
                If chkBox IsNot Nothing Then
                    If chkBox.Checked = True Then
                        If strErrMsg <> "" Then
                            strErrMsg += vbCrLf
                        End If
                        intCnt = intCnt + 1
                        strErrMsg += intCnt & ".零用金不得逕行暫付，零用金如需借錢，請自行填寫零用金借款單。"
                    End If
                End If
            End If
        End If

        ' Only for user levels above 2, the stored record (acmNo from TBAcmWordNum.ToolTip, 0 when
        ' empty) is checked for approval. PCnt counts payment visas whose acmNo or acmNoPrv equals
        ' this record. The product flag comes from the line with acmNo1=0 and reads as "" when
        ' that row is absent.
        If strDefUserLevel > 2 Then
            strSql = " Select MP.acmProdAssFlag, MP.acmProdAssDate, MP.acmProdAssUser  " & vbCrLf &
   "           , M.acmPassFlag, M.acmPassDate, M.acmPassUser  " & vbCrLf &
    "           , M.acmUnitPassFlag, M.acmUnitPassDate, M.acmUnitPassUser   " & vbCrLf &
    "           , (Select count(*) From actPayVisa PVD Where PVD.acmYear=M.acmYear And (PVD.acmNo=M.acmNo Or PVD.acmNoPrv=M.acmNo)  ) As PCnt " & vbCrLf &
       "            , M.acmAutoPrePayFlag " & vbCrLf &
        "       From actMain M " & vbCrLf &
        "               Left Join actMainProd MP On MP.acmYear=M.acmYear And MP.acmNo=M.acmNo And MP.acmNo1=0  " & vbCrLf &
    "           Where M.acmYear= " & intDefYear & " And M.acmNo=" & Val(TBAcmWordNum.ToolTip)

            dtTmp = GetDbTable(strSql)
            ' When the record is not found, no approval check is applied.
            If dtTmp.Rows.Count > 0 Then
                ' Mode "2" blocks only when payment visas exist and auto prepay is 0. Mode "3"
                ' blocks on the main pass flag, and "5" adds the product flag. Every other mode
                ' adds the unit pass flag too.
                Select Case strModFlag
                    Case "2"
                        If Val(dtTmp.Rows(0).Item("PCnt") & "") > 0 AndAlso Val(dtTmp.Rows(0).Item("acmAutoPrePayFlag") & "") = 0 Then
                            If strErrMsg <> "" Then
                                strErrMsg += vbCrLf
                            End If
                            intCnt = intCnt + 1
                            strErrMsg += intCnt & ".本筆簽證資料已報支，無法修改。"
                        End If
                    Case "3"
                        If (dtTmp.Rows(0).Item("acmPassFlag") & "") = "1" Then
                            If strErrMsg <> "" Then
                                strErrMsg += vbCrLf
                            End If
                            intCnt = intCnt + 1
                            strErrMsg += intCnt & ".資料已被審核，無法變更。"
                        End If
                    Case "5"
                        If (dtTmp.Rows(0).Item("acmPassFlag") & "") = "1" OrElse (dtTmp.Rows(0).Item("acmProdAssFlag") & "") = "1" Then
                            If strErrMsg <> "" Then
                                strErrMsg += vbCrLf
                            End If
                            intCnt = intCnt + 1
                            strErrMsg += intCnt & ".資料已被審核，無法變更。"
                        End If
                    Case Else
                        If (dtTmp.Rows(0).Item("acmPassFlag") & "") = "1" OrElse (dtTmp.Rows(0).Item("acmProdAssFlag") & "") = "1" OrElse (dtTmp.Rows(0).Item("acmUnitPassFlag") & "") = "1" Then
                            If strErrMsg <> "" Then
                                strErrMsg += vbCrLf
                            End If
                            intCnt = intCnt + 1
                            strErrMsg += intCnt & ".資料已被審核，無法變更。"
                        End If
                End Select
            End If
        End If

        ' "OK" is returned as the success value in place of an empty message.
        If strErrMsg = "" Then strErrMsg = "OK"
        Return strErrMsg
    End Function


    ''' <summary>
    ''' Deletion of the main record, each present child control's data, the auto-bid and temp-pay
    ''' entries, and the ClearAcmNoMainTrl step all share one SqlTransaction. Either all are
    ''' committed or, on any exception, all are rolled back.
    ''' </summary>
    Private Function UpdateDeleteData() As String
        Dim cn As SqlConnection
        Dim cmd As SqlCommand
        Dim mytr As SqlTransaction

        cn = NewConn()
        cn.Open()
        cmd = cn.CreateCommand
        cmd.CommandType = CommandType.Text
        mytr = cn.BeginTransaction()
        cmd.Connection = cn
        cmd.Transaction = mytr
        Try
            '採購註銷及原始憑證註銷
            DeleteActMainData(intDefYear, Trim(TBAcmWordNum.ToolTip), strLoginUserName, , , mytr)
            If objCtrl1 IsNot Nothing Then
                objCtrl1.DeleteData(, mytr)
            End If
            If objCtrl2 IsNot Nothing Then
                objCtrl2.DeleteData(, mytr)
            End If
            If objCtrl3 IsNot Nothing Then
                objCtrl3.DeleteData(, mytr)
            End If
            If objCtrl4 IsNot Nothing Then
                objCtrl4.DeleteData(, mytr)
            End If
            If objCtrl5 IsNot Nothing Then
                objCtrl5.DeleteData(, mytr)
            End If
            If objCtrl7 IsNot Nothing Then
                objCtrl7.DeleteData(, mytr)
            End If
            Dim objChk As CheckBox
            objChk = DirectCast(FindControl("CBAutoBid"), CheckBox)
            ' These deletions depend only on the checkbox existing on the page, not on whether it
            ' is checked.
            If objChk IsNot Nothing Then
                DeleteAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, cmd, mytr, cn)
            End If
            objChk = DirectCast(FindControl("CBAutoTempPay"), CheckBox)
            If objChk IsNot Nothing Then
                DeleteAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, 1, cmd, mytr, cn)
            End If
            ' ClearAcmNoMainTrl runs last, inside the same transaction, just before the commit.
            ClearAcmNoMainTrl(cmd, mytr, cn)
            mytr.Commit()
            Return "Y"
        Catch ex As Exception
            ' The error text is shown to the user before rollback, and "N" tells the caller
            ' nothing was deleted.
            Show(ex.Message)
            mytr.Rollback()
            Return "N"
        Finally
            ' Finally runs after either Return, so the command and connection are released on
            ' success and failure alike.
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Function

End Class
