Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Partial Class FrmCaseOther
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds an extra filter from the list mode, mod flag, pass dropdown and word-number search,
    ''' and adds it to the saved search condition. It then queries the year's rows for the current
    ''' kind and shows the row count. The parWhereTxt argument is replaced by the condition built
    ''' here.
    ''' </summary>
    Private Function LoadGrid1Data(Optional parAcmNo As Integer = -1, Optional parAcmWordNum As String = Nothing, Optional parSMonth As Integer = 0, Optional parEMonth As Integer = 0, Optional parWorkUnitNo As String = Nothing, Optional parBgtUnitNo As String = Nothing, Optional parField As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing) As DataTable

        ' A word-number search clears the month choice and range and sets the pass dropdown to its
        ' last item. In flags "2" and "3" it also clears the unit filters, so the numbered case is
        ' not hidden by them.
        If strAcmWordNum <> "" Then
            DDLSortMonth.SelectedIndex = -1
            DDLSortAccPassFlag.SelectedIndex = DDLSortAccPassFlag.Items.Count - 1

            parSMonth = 0
            parEMonth = 0
            If strModFlag = "2" OrElse strModFlag = "3" Then
                DDLSortDep.SelectedIndex = -1
                parWorkUnitNo = Nothing
                parBgtUnitNo = Nothing
            End If
        End If


        Dim stfWhere As String = ""

        '查詢列表區分
        If intHisListFlag = 9 Then
            ' List mode 9 limits rows to the user's employee number, or to the work user name when
            ' no number is set. Single quotes are doubled before being embedded.
            If strDefUserNo <> Nothing Then
                stfWhere &= " And M.acmEmpNo='" & Replace(strDefUserNo, "'", "''") & "'"
            Else
                stfWhere &= " And M.acmWorkUserNo='" & Replace(strDefUserName, "'", "''") & "'"
            End If
        End If
        If intHisListFlag = 2 Then
            stfWhere &= " And acmTeaCode='" & Replace(strDefTeamNo, "'", "''") & "'"
        End If

        '一級主管審核處理
        If strModFlag = "2" Then
            ' In flag "2" with strShowNotUnitPass "0", only cases already passed by the unit are
            ' listed.
            If strShowNotUnitPass = "0" Then
                stfWhere &= " And IsNull(M.acmUnitPassFlag,'0')='1' "
            End If

            ' The lowest acpPassFlag over the case's pay rows with no acmNo1 decides the match.
            ' For example, flags "1" and "0" give "0", so the case lists under "0". Only when
            ' every row is "1" does it list under "1". A case with no pay rows counts as "0".
            ' Other dropdown values add no condition.
            Select Case DDLSortAccPassFlag.SelectedValue
                Case "0"
                    stfWhere &= " And IsNull((Select Min(IsNull(acpPassFlag,'0')) " & _
                                "From actPay PD Where PD.acmYear= M.acmYear And PD.acmNo=  M.acmNo And IsNull(PD.acmNo1,0)=0),'0') ='0' "
                Case "1"
                    stfWhere &= " And IsNull((Select Min(IsNull(acpPassFlag,'0')) " & _
                                "From actPay PD Where PD.acmYear= M.acmYear And PD.acmNo=  M.acmNo And IsNull(PD.acmNo1,0)=0),'0') ='1' "
            End Select

        Else
            ' Outside flag "2", the dropdown filters on the unit pass flag. An empty value adds no
            ' condition.
            If DDLSortAccPassFlag.SelectedValue <> "" Then
                stfWhere &= " And IsNull(M.acmUnitPassFlag,'0')='" & DDLSortAccPassFlag.SelectedValue & "'"
            End If
        End If

        '編號查詢
        If strAcmWordNum <> "" Then
            stfWhere &= " And M.acmWordNum='" & Replace(strAcmWordNum, "'", "''") & "'"
        End If

        ' Each fragment in stfWhere begins with " And", so it extends the condition returned by
        ' FindWhere.
        parWhereTxt = FrmSearch.FindWhere(TBFindSql.Value) & stfWhere
        ' strLoadAddMe is appended last as an Or on its word number, letting that case appear
        ' alongside the filtered rows. It is skipped when it equals the number already searched.
        If strLoadAddMe <> "" Then
            If strAcmWordNum <> strLoadAddMe Then
                parWhereTxt &= " Or M.acmWordNum='" & Replace(strLoadAddMe, "'", "''") & "'" & vbCrLf
            End If
        End If
        Const intNoHasReplyFlag As Integer = 0
        Dim dtResult As DataTable = DB.BaseSql.DAT.BaseAct.GetAllVisaDT(intDefYear, parAcmNo _
        , , , , , , , strDefKidNum, DDLSortMonth.SelectedValue, , , parSMonth, parEMonth, , parWorkUnitNo, parBgtUnitNo, _
        , , , , , , , , , , , parField, parWhereTxt, parOrderTxt, intNoHasReplyFlag)

        ' The label shows the total number of rows returned, not the rows on the current page.
        LBRecordCnt.Text = dtResult.Rows.Count
        Return dtResult
    End Function

    Private Sub DataGrid1_ItemCreated(sender As Object, e As DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            ' Sets the pager cell's colspan attribute to 9.
            CType(e.Item.Controls(0), System.Web.UI.WebControls.TableCell).Attributes.Add("colspan", 9)
        End If
    End Sub
    Protected Sub DataGrid1_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or _
            e.Item.ItemType = ListItemType.Item Or _
            e.Item.ItemType = ListItemType.SelectedItem Then
            ' Column 3 of every data row, including alternating and selected rows, is converted by
            ' WDateToCDate after binding. Header, footer and pager rows are left as they are.
            e.Item.Cells(3).Text = DB.Base.BIZ.BaseBiz.WDateToCDate(e.Item.Cells(3).Text)
        End If
    End Sub

    Protected Sub DataGrid1_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        ' While adding, editing or searching, the selection is put back to the row saved by
        ' GetCurrentIndex, so the user cannot switch cases mid-edit.
        If Me.ViewState("strWorkStatus") = "add" Or Me.ViewState("strWorkStatus") = "edit" Or Me.ViewState("strWorkStatus") = "search" Then
            DataGrid1.SelectedIndex = Me.ViewState("intRecNo")
        End If
    End Sub

    Protected Sub DataGrid1_PageIndexChanged(source As Object, e As DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        '設定頁數
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
            BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
            DataGrid1.DataBind()
            If Not DataGrid1.PageCount - 1 < e.NewPageIndex Then
                DataGrid1.CurrentPageIndex = e.NewPageIndex
            Else
                DataGrid1.CurrentPageIndex = DataGrid1.PageCount - 1
            End If
        End If
    End Sub

    Private Sub DataGrid1_SortCommand(source As Object, e As DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        '資料依欄位DA序或DA排序
        Dim intI As Integer
        Dim strOrde As String
        Dim strTmp As String

        ' TBOrderTxt holds the current order, for example "acmNo ASC". Clicking the same column
        ' while it is ascending switches it to DESC. Any other click starts a new ascending order.
        If TBOrderTxt.Value = "" Then
            strOrde = e.SortExpression & " ASC"
            strTmp = "▲"
        Else
            If TBOrderTxt.Value.IndexOf(e.SortExpression) >= 0 Then
                If TBOrderTxt.Value.IndexOf("ASC") > 0 Then
                    strOrde = e.SortExpression & " DESC"
                    strTmp = "▼"
                Else
                    strOrde = e.SortExpression & " ASC"
                    strTmp = "▲"
                End If
            Else
                strOrde = e.SortExpression & " ASC"
                strTmp = "▲"
            End If
        End If

        ' Arrows are removed from every header before the new arrow is added, so only the sorted
        ' column shows one.
        For intI = 0 To DataGrid1.Columns.Count - 1
            DataGrid1.Columns(intI).HeaderText = Replace(DataGrid1.Columns(intI).HeaderText, "▼", "")
            DataGrid1.Columns(intI).HeaderText = Replace(DataGrid1.Columns(intI).HeaderText, "▲", "")
            If DataGrid1.Columns(intI).SortExpression = e.SortExpression Then
                DataGrid1.Columns(intI).HeaderText &= strTmp
            End If
        Next
        ' The order is stored in the hidden field before rebinding, so it survives the postback.
        TBOrderTxt.Value = strOrde
        BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Private Sub GetCurrentIndex()
        ' These ViewState values are what the selection handler restores while a case is being
        ' edited.
        Me.ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        Me.ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

    Private Sub ClearGrid1Index()
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    Private Sub DisableGrid1Caption(ByVal parStatus As Boolean, Optional ByVal parBColIndex As Integer = 1)
        Dim intI As Integer
        With DataGrid1
            ' Walks the cells at child index 1 of the grid's inner table from parBColIndex on, and
            ' disables the first LinkButton in each. Cells whose first control is not a LinkButton
            ' raise a cast error, which is swallowed.
            With .Controls(0).Controls(1)
                For intI = parBColIndex To .Controls.Count - 1
                    Try
                        CType(.Controls(intI).Controls(0), LinkButton).Enabled = False
                    Catch ex As Exception
                    End Try
                Next

            End With
        End With
    End Sub


    ''' <summary>
    ''' Runs the SQL in SQLFiles/ChkPVInAcc.txt after filling its placeholders from the current
    ''' case. Without the file the case is treated as free ("OK").
    ''' </summary>
    Private Function ChkAccSatatus() As String
        Dim path = Server.MapPath("~") & "/SQLFiles/ChkPVInAcc.txt"
        If Not System.IO.File.Exists(path) Then
            Return "OK"
        End If

        Dim strChkPVSQL As String = DB.Base.BIZ.BaseBiz.ReadFromTextFile(path)
        ' The year is padded to at least three characters, so 99 gives "Y099" and 113 gives
        ' "Y113".
        Dim strTableYear = "Y" & Right("0" & intDefYear, 3)
        strChkPVSQL = strChkPVSQL.Replace("{@parAcmYear}", intDefYear) _
            .Replace("{@parTableYear}", strTableYear) _
            .Replace("{@parAcmNo1}", 0)

        strChkPVSQL = strChkPVSQL.Replace("{@parAcmNo}", objCtrl1.GetAcmNo) _
            .Replace("{@parAcpPayNo}", 1) _
            .Replace("{@parAcmWordNum}", objCtrl1.GetAcmWordNum)

        Dim dt As DataTable = ToolsFun.MsDbFun.GetDbTable(strChkPVSQL)
        ' Each row returned adds one message chosen by MyFlag, joined with line breaks. "OK" is
        ' returned only when no rows come back, and callers test for that exact text.
        If dt.Rows.Count > 0 Then
            Dim strM As String = ""
            For ii As Integer = 0 To dt.Rows.Count - 1
                If strM <> "" Then strM &= vbCrLf
                Select Case dt.Rows(ii).Item("MyFlag")
                    Case "1"
                        strM &= "資料已開傳票，無法編輯或刪除。"
                    Case "2"
                        strM &= "資料已到零用金系統，無法編輯或刪除。"
                    Case Else
                        strM &= "資料已到下個關卡，無法編輯或刪除。"
                End Select
            Next
            Return strM
        End If
        Return "OK"
    End Function

    ''' <summary>
    ''' Collects every failed check as a line of text and returns "OK" only when none fail. It
    ''' checks three things: the linked source total against the claim total, the review state for
    ''' users above level 2, and the accounting stage when strSentFlag is "1".
    ''' </summary>
    Private Function CheckAllInputData()
        '檢查資料是否正確
        Dim strM As String = ""

        ' Runs only when SetOtherUnitData has found a unit key. strUnitKey is a comma list of ids
        ' placed directly in the IN clause.
        If Me.TBOtherUnitFlag.Value <> Nothing AndAlso strUnitKey <> Nothing Then
            Dim dblOthVisaMoney As Double
            Dim strPayName As String
            Dim strSqlTxt As String
            ' The kind picks the source table or helper. For a kind not listed, the source total
            ' stays 0 and the pay name stays Nothing, but the comparison still runs.
            Select Case LCase(strDefKidNum)
                Case LCase("Extra")
                    strPayName = "值班費"
                    strSqlTxt = " Select Sum(acpExtMoney) From actPayExtra Where acmYear =" & intDefYear & " And acpExtNo In (" & strUnitKey & ")"
                    dblOthVisaMoney = ToolsFun.MsDbFun.GetDbVal(strSqlTxt)
                Case LCase("Trl1")
                    strPayName = "國內差旅"
                    dblOthVisaMoney = DB.BaseSql.DAT.BasePayVal.GetPayDtlTrlMoneyVal(intDefYear, SplitUnitKeys(strUnitKey))
                Case LCase("Trl2")
                    strPayName = "國外差旅"
                    dblOthVisaMoney = DB.BaseSql.DAT.BasePayVal.GetPayDtlTrlMoneyVal(intDefYear, SplitUnitKeys(strUnitKey))
                Case LCase("STrl")
                    strPayName = "短差費"
                    strSqlTxt = " Select Sum(acpExtMoney) From actPayExtraTrl Where acmYear =" & intDefYear & " And acpExtNo In (" & strUnitKey & ")"
                    dblOthVisaMoney = ToolsFun.MsDbFun.GetDbVal(strSqlTxt)
            End Select

            Dim dblVisaMoney = objCtrl2.GetVisaTotalMoney
            ' Totals are compared exactly. For example, linked rows summing to 1,500 against a
            ' claim total of 1,200 add a mismatch message.
            If dblOthVisaMoney <> dblVisaMoney Then
                If strM <> "" Then strM &= vbCrLf
                strM &= strPayName & "資料總金額($" & Format(dblOthVisaMoney, "#,0") & ")，與報支總金額($" & Format(dblVisaMoney, "#,0") & ")不相符，請確認金額。"
            End If
        End If

        ' strDefUserLevel is compared as a number, so "3" runs these checks and "2" skips them.
        If strDefUserLevel > 2 Then   '一級主管以下資料處理
            Dim strSqlTxt As String
            strSqlTxt = " Select MP.acmProdAssFlag, MP.acmProdAssDate, MP.acmProdAssUser  " & vbCrLf & _
                        "           , M.acmPassFlag, M.acmPassDate, M.acmPassUser  " & vbCrLf & _
                        "           , M.acmUnitPassFlag, M.acmUnitPassDate, M.acmUnitPassUser   " & vbCrLf & _
                        "           , (Select count(*) From actPayVisa PVD Where PVD.acmYear=M.acmYear And (PVD.acmNo=M.acmNo Or PVD.acmNoPrv=M.acmNo)  ) As PCnt " & vbCrLf & _
                        "       From actMain M " & vbCrLf & _
                        "               Left Join actMainProd MP On MP.acmYear=M.acmYear And MP.acmNo=M.acmNo And MP.acmNo1=0  " & vbCrLf & _
                        "           Where M.acmYear= " & intDefYear & " And M.acmNo=" & objCtrl1.GetAcmNo

            Dim dt As DataTable = ToolsFun.MsDbFun.GetDbTable(strSqlTxt)
            If dt.Rows.Count > 0 Then
                ' Flag "2" adds no review check. Flag "3" blocks on the main pass flag only, "5"
                ' also on the product pass flag, and any other flag on any of the three. Appending
                ' "" turns database nulls into "".
                Select Case strModFlag
                    Case "2"    '一級主管審核處理
                    Case "3"    '成本分攤處理
                        If dt.Rows(0).Item("acmPassFlag") & "" = "1" Then
                            If strM <> "" Then strM &= vbCrLf
                            strM &= "資料已被審核，無法變更。"
                        End If
                    Case "5"
                        If dt.Rows(0).Item("acmPassFlag") & "" = "1" OrElse dt.Rows(0).Item("acmProdAssFlag") & "" = "1" Then
                            If strM <> "" Then strM &= vbCrLf
                            strM &= "資料已被審核，無法變更。"
                        End If
                    Case Else
                        If dt.Rows(0).Item("acmPassFlag") & "" = "1" OrElse dt.Rows(0).Item("acmProdAssFlag") & "" = "1" OrElse dt.Rows(0).Item("acmUnitPassFlag") & "" = "1" Then
                            If strM <> "" Then strM &= vbCrLf
                            strM &= "資料已被審核，無法變更。"
                        End If
                End Select
            End If
        End If

        ' The accounting-stage check applies only when strSentFlag is "1". Any message other than
        ' "OK" is added to the result.
        If strSentFlag = "1" Then
            Dim objChkMsg = ChkAccSatatus()
            If objChkMsg <> "OK" Then
                If strM <> "" Then strM &= vbCrLf
                strM &= objChkMsg
            End If
        End If


        If strM = "" Then
            strM = "OK"
        End If
        Return strM
    End Function

    ''' <summary>
    ''' Deletes the case from every present control inside one transaction, updates the linked rows
    ''' and final flag, then checks budget use before committing. Returns "Y" on commit. On any
    ''' error it shows the message and returns "N", and the uncommitted work is rolled back when
    ''' Finally closes the connection.
    ''' </summary>
    Private Function UpdateDeleteData() As String
        Dim result As String
        Dim conn As SqlConnection = ToolsFun.MsDbFun.NewConn
        conn.Open()
        Dim comm As SqlCommand = conn.CreateCommand()
        comm.CommandType = CommandType.Text
        Dim trans As SqlTransaction = conn.BeginTransaction()
        comm.Connection = conn
        comm.Transaction = trans

        Try
            ' The pay-visa rows are read before anything is deleted, so the budget check below
            ' still covers the lines being removed.
            Dim tmpdtPV As DataTable = BL.ActBudgetCheck.Biz.ActDataFun.GetActPayVisaDT(intDefYear, objCtrl1.GetAcmNo, intDefYear, "1", True, conn, trans)

            '沖銷傳票所要的
            If strSentFlag = "1" Then
                ' When strSentFlag is "1", the accounting-side records are removed first, in the
                ' same transaction.
                DB.ActToOldAcc.BIZ.PayVisaToAccData.DeleteAccVisaData(intDefYear, objCtrl1.GetAcmNo, 0, 0, intDefYear, "1", , , comm, conn, trans)
            End If


            ' Every control gets the same transaction, so a failure in any of them undoes the
            ' deletes before it.
            objCtrl1.DeleteData(comtmp:=Nothing, trtmp:=trans)

            objCtrl2.DeleteData(comtmp:=Nothing, trtmp:=trans)
            If objCtrl3 IsNot Nothing Then
                objCtrl3.DeleteData(comtmp:=Nothing, trtmp:=trans)
            End If
            If objCtrl4 IsNot Nothing Then
                objCtrl4.DeleteData(comtmp:=Nothing, trtmp:=trans)
            End If
            If objCtrl5 IsNot Nothing Then
                objCtrl5.DeleteData(, trans)
            End If
            If objCtrl6 IsNot Nothing Then
                objCtrl6.DeleteData(comtmp:=Nothing, trtmp:=trans)
            End If
            If objCtrl7 IsNot Nothing Then
                objCtrl7.DeleteData(, trans)
            End If
            If objCtrl8 IsNot Nothing Then
                objCtrl8.DeleteData(, trans)
            End If
            If objCtrl9 IsNot Nothing Then
                objCtrl9.DeleteData(comtmp:=Nothing, trtmp:=trans)
            End If


            ' Frees the rows linked to the case, also on a later visit when no hand-over (strUnitKey) is open.
            UpdateOtherUnitData(intDefYear, objCtrl1.GetAcmNo, intDefYear, 1, strUnitKey, 0, 0, False, Nothing, Nothing, trans)

            DB.BaseSql.DAT.BasePayMDL.UpdateMyFinalFlag(intDefYear, objCtrl1.GetAcmWordNum, IIf(CBAccPassFlag.Checked, "1", "0"), objCtrl1.GetPassDate, Nothing, "12", comtmp:=comm, contmp:=conn, trtmp:=trans)

            ' Rows still present after the updates are merged with the earlier snapshot and made
            ' distinct, so each affected budget line is checked once.
            Dim dtNewPV As DataTable = BL.ActBudgetCheck.Biz.ActDataFun.GetActPayVisaDT(intDefYear, objCtrl1.GetAcmNo, intDefYear, "1", conn, trans)
            tmpdtPV.Merge(dtNewPV)
            tmpdtPV = BL.ActBudgetCheck.Biz.DataTableFun.GetDistinctDT(tmpdtPV)

            ' The app setting "1" checks budget by month. Any other value, or a missing setting,
            ' checks by year.
            Dim objCheckOverBudgetMonth = System.Configuration.ConfigurationManager.AppSettings("CheckOverBudgetMonth") & ""
            If objCheckOverBudgetMonth = "1" Then
                BL.ActBudgetCheck.Biz.ActCheckBudget.CheckOverBudget(tmpdtPV, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.ByMonth, conn, Nothing, trans)
            Else
                BL.ActBudgetCheck.Biz.ActCheckBudget.CheckOverBudget(tmpdtPV, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.ByYear, conn, Nothing, trans)
            End If

            ' Commit is reached only if every delete, update and budget check above ran without
            ' raising.
            trans.Commit()
            result = "Y"
        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
            result = "N"
        Finally
            comm.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
        Return result
    End Function

End Class
