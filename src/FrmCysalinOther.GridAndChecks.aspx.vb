Imports DB.BaseSql.DAT
Imports DB.Base.BIZ
Imports Sys.BusinessLayer.Info
Imports BL.ActBudgetCheck.Biz.EnumFun
Imports BL.ActBudgetCheck.Biz
Imports DB.ActToOldAcc.BIZ
Imports ToolsFun
Imports System.Web.UI.WebControls

Partial Public Class FrmCysalinOther
    Inherits System.Web.UI.Page

#Region "共用變數區"

    '宣告變數

    '設定參數 


#End Region


    '讀取資料
    Private Function LoadGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSMonth As Integer = Nothing, Optional ByVal parEMonth As Integer = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable

        ' Targeting one word number resets the month filter and moves the review filter to its
        ' last item, so the case is found whatever the filters were. In modes "2" and "3" the
        ' department filter is dropped as well.
        If strAcmWordNum <> "" Then
            DDLSortMonth.SelectedIndex = -1 '月份排序
            DDLSortAccPassFlag.SelectedIndex = DDLSortAccPassFlag.Items.Count - 1
            parSMonth = 0
            parEMonth = 0

            If strModFlag = "2" Or strModFlag = "3" Then
                DDLSortDep.SelectedIndex = -1 '課室別排序 
                parWorkUnitNo = Nothing
                parBgtUnitNo = Nothing
            End If
        End If

        Dim objDT As DataTable
        Dim strWhereTxt As String = ""

        '先讀主檔資料 
        If intHisListFlag = 9 Then
            ' History flag 9 limits the list to the user's own cases: by employee number when one
            ' is known, else by work user name. Single quotes are doubled before the value is
            ' quoted.
            If strDefUserNo <> Nothing Then
                strWhereTxt = strWhereTxt & " And M.acmEmpNo='" & Replace(strDefUserNo, "'", "''") & "'"
            Else
                strWhereTxt = strWhereTxt & " And M.acmWorkUserNo='" & Replace(strDefUserName, "'", "''") & "'"
            End If
        End If

        '20130429增加報支單位判斷
        If intHisListFlag = 2 Then
            ' History flag 2 limits the list to the user's team code.
            strWhereTxt = strWhereTxt & " And acmTeaCode='" & Replace(strDefTeamNo, "'", "''") & "'"
        End If

        If strModFlag = "2" Then '只有維護才限定批次資料 
            ' In mode "2", strShowNotUnitPass "0" keeps only unit-reviewed cases. The dropdown
            ' then filters on the lowest acpPassFlag among the case's pay rows with acmNo1 0, with
            ' null counting as "0". Flags 1 and 0 give Min "0", so that case lists under "0"; a
            ' case with no pay rows also counts as "0".
            If strShowNotUnitPass = "0" Then strWhereTxt = strWhereTxt & " And IsNull(M.acmUnitPassFlag,'0')='1' "  '只顯示已單位審核資料

            Select Case DDLSortAccPassFlag.SelectedValue
                Case "0" '未審核 (沒有會計審核資料才可編輯)
                    strWhereTxt = strWhereTxt & " And IsNull((Select Min(IsNull(acpPassFlag,'0')) From actPay PD Where PD.acmYear= M.acmYear And PD.acmNo=  M.acmNo And IsNull(PD.acmNo1,0)=0),'0') ='0' "
                Case "1" '已審核
                    strWhereTxt = strWhereTxt & " And IsNull((Select Min(IsNull(acpPassFlag,'0')) From actPay PD Where PD.acmYear= M.acmYear And PD.acmNo=  M.acmNo And IsNull(PD.acmNo1,0)=0),'0') ='1' "
            End Select
        Else
            ' Outside mode "2", the same dropdown filters on the unit-review flag directly.
            If DDLSortAccPassFlag.SelectedValue <> "" Then strWhereTxt = strWhereTxt & " And IsNull(M.acmUnitPassFlag,'0')='" & Replace(DDLSortAccPassFlag.SelectedValue, "'", "''") & "'"
        End If

        If strAcmWordNum <> "" Then strWhereTxt = strWhereTxt & " And M.acmWordNum='" & Replace(strAcmWordNum, "'", "''") & "'"

        ' Whatever where text the caller passed is replaced by the search-box filter plus the
        ' clauses built above.
        parWhereTxt = FrmSearch.FindWhere(TBFindSql.Value) & strWhereTxt

        If strLoadAddMe <> "" Then
            ' Appends an Or clause on word number strLoadAddMe. It is skipped when that number is
            ' already the targeted one, which the And clause above covers.
            If strAcmWordNum <> strLoadAddMe Then '單號不是自己所填的才執行 
                parWhereTxt = parWhereTxt & " Or M.acmWordNum='" & Replace(strLoadAddMe, "'", "''") & "'" & vbCrLf
            End If
        End If

        '呼叫函式
        objDT = GetAllVisaDT(intDefYear, parAcmNo,
                -1,
                -1,
                -1,
                -1,
                -1,
                -1,
        strDefKidNum, DDLSortMonth.SelectedValue,
                Nothing,
                -1,
                parSMonth,
                parEMonth,
                Nothing,
                parWorkUnitNo,
                parBgtUnitNo,
                0,
                Nothing,
                Nothing,
                Nothing,
                Nothing,
                Nothing,
                Nothing,
                0,
                Nothing,
                0,
                0,
                parField,
                parWhereTxt,
                parOrderTxt,
                0,
                Nothing,
                Nothing,
                Nothing
                )

        ' Shows the row count of the whole result, not of the current page.
        LBRecordCnt.Text = objDT.Rows.Count
        Return objDT
    End Function

    '合併欄位 
    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        ' The pager cell is stretched over 9 columns.
        If e.Item.ItemType = ListItemType.Pager Then '分頁工具列
            '呼叫時，將參數ColSpan值直接傳入 
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 9)
        End If
    End Sub

    '每一筆資料秀出時觸發
    Protected Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
            ' Only data rows are converted, so the header and pager cells keep their text. This
            ' runs on every bind.
            e.Item.Cells(3).Text = WDateToCDate(e.Item.Cells(3).Text)
        End If
    End Sub

    '資料列被選取時觸發 (選擇後才有值) 
    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        ' While adding, editing or searching, a click on another row is reverted to the index
        ' saved by GetCurrentIndex, so the record being worked on cannot change.
        If ViewState("strWorkStatus") = "add" Or ViewState("strWorkStatus") = "edit" Or ViewState("strWorkStatus") = "search" Then
            DataGrid1.SelectedIndex = ViewState("intRecNo")
        End If
    End Sub

    '分頁時，要重新定義頁數
    Protected Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" AndAlso ViewState("strWorkStatus") <> "search" Then
            BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
            DataGrid1.DataBind()
            ' Clamps the requested page: with PageCount 3, a NewPageIndex of 5 becomes 2.
            If e.NewPageIndex <= DataGrid1.PageCount - 1 Then
                DataGrid1.CurrentPageIndex = e.NewPageIndex
            Else
                DataGrid1.CurrentPageIndex = DataGrid1.PageCount - 1
            End If
        End If
    End Sub

    '排序時觸發
    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim I As Integer, strSort As String, strOrderStr As String
        ' Clicking the column already in TBOrderTxt flips ASC to DESC and back; any other column
        ' starts with ASC. For example, "acmDate ASC" followed by another acmDate click gives
        ' "acmDate DESC" and ▼. The match is by substring, and IndexOf("ASC") > 0 ignores a hit at
        ' position 0.
        If TBOrderTxt.Value = "" Then
            strSort = e.SortExpression & " ASC"
            strOrderStr = "▲"
        Else
            If TBOrderTxt.Value.IndexOf(e.SortExpression) >= 0 Then
                If TBOrderTxt.Value.IndexOf("ASC") > 0 Then
                    strSort = e.SortExpression & " DESC"
                    strOrderStr = "▼"
                Else
                    strSort = e.SortExpression & " ASC"
                    strOrderStr = "▲"
                End If
            Else
                strSort = e.SortExpression & " ASC"
                strOrderStr = "▲"
            End If
        End If

        ' Arrows are stripped from every header and then added back only to columns whose
        ' SortExpression equals the clicked one.
        For I = 0 To DataGrid1.Columns.Count - 1 '清除所有其他欄位之排序符號
            DataGrid1.Columns(I).HeaderText = Replace(DataGrid1.Columns(I).HeaderText, "▼", "")
            DataGrid1.Columns(I).HeaderText = Replace(DataGrid1.Columns(I).HeaderText, "▲", "")
            If DataGrid1.Columns(I).SortExpression = e.SortExpression Then
                DataGrid1.Columns(I).HeaderText = DataGrid1.Columns(I).HeaderText & strOrderStr
            End If
        Next
        TBOrderTxt.Value = strSort
        BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    '取得Grid中的PageIndex 及 RecardIndex
    Private Sub GetCurrentIndex()
        ' Saved so that DataGrid1_SelectedIndexChanged can restore the row while a record is being
        ' worked on.
        ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

    '清除頁數及資料列所在位置 
    Private Sub ClearGrid1Index()
        DataGrid1.CurrentPageIndex = 0  '將指到第一頁
        DataGrid1.SelectedIndex = -1    '取消選取資料列 
    End Sub

    '透過程式控制不能按GridView欄位 (欄位要有設定LinkButton按鍵才可排序)
    Private Sub DisableGrid1Caption(ByVal parStatus As Boolean, Optional ByVal parBColIndex As Integer = 1)
        ' Walks the cells of the grid's header row from parBColIndex onwards and sets Enabled
        ' False on each cell's first LinkButton. Cells without one throw, and the empty Catch
        ' skips them.
        Dim I As Integer
        With DataGrid1
            With .Controls(0).Controls(1)
                For I = parBColIndex To .Controls.Count - 1
                    Try
                        CType(.Controls(I).Controls(0), LinkButton).Enabled = False
                    Catch ex As Exception

                    End Try
                Next
            End With
        End With
    End Sub

#Region "檢查使用"

    Private Function ChkAccSatatus() As String

        '假如檔案不存在則執行 
        Dim strChkPVFile As String = Server.MapPath("~") & "/SQLFiles/ChkPVInAcc.txt"
        ' The check is optional: without the SQL file under SQLFiles, the result is simply "OK".
        If System.IO.File.Exists(strChkPVFile) = False Then Return "OK"

        Dim strChkPVSQL As String = ReadFromTextFile(strChkPVFile)

        '設定傳票資料年限 (已傳到會計建檔、零用金) 
        Dim strTableYear As String = "Y" & Right("0" & intDefYear, 3)
        ' The table year is "Y" plus the last three characters of "0" & year. Year 109 gives
        ' "0109" and so "Y109"; year 99 gives "099" and so "Y099". The acmNo1 placeholder is
        ' always 0.
        strChkPVSQL = strChkPVSQL.Replace("{@parAcmYear}", intDefYear).Replace("{@parTableYear}", strTableYear).Replace("{@parAcmNo1}", 0)

        '判斷所選科目編號
        strChkPVSQL = strChkPVSQL.Replace("{@parAcmNo}", objCtrl1.GetAcmNo).Replace("{@parAcpPayNo}", 1).Replace("{@parAcmWordNum}", objCtrl1.GetAcmWordNum)

        ' The file's query is run with the placeholders filled in; any row means the case has
        ' moved on.
        Dim ChkPVDT As DataTable = MsDbFun.GetDbTable(strChkPVSQL, Nothing, Nothing, Nothing, -1)

        If ChkPVDT.Rows.Count > 0 Then
            Dim strMessage As String = ""

            For R As Integer = 0 To ChkPVDT.Rows.Count - 1
                If strMessage <> "" Then strMessage &= vbCrLf
                ' Each row adds one line chosen by MyFlag, with the lines joined by vbCrLf. The
                ' result is either "OK" or these messages.
                Select Case ChkPVDT.Rows(R)("MyFlag")
                    Case "1" : strMessage &= "資料已開傳票，無法編輯或刪除。"
                    Case "2" : strMessage &= "資料已到零用金系統，無法編輯或刪除。"
                    Case Else : strMessage &= "資料已到下個關卡，無法編輯或刪除。"
                End Select
            Next

            Return strMessage
        Else
            Return "OK"
        End If

    End Function

#End Region

    '檢查所有輸入資料是否正確
    Private Function CheckAllInputData()

        ' Collects every failed rule as a line of text and returns "OK" only when none failed.
        Dim strCheck As String = ""   '檢查字串
        Dim strSql As String
        Dim dblVisaMoney As Double, dblOthVisaMoney As Double
        Dim strOthType As String
#Region "檢查總報支金額"

        ' When other-unit records are attached, their total for the current kind is compared with
        ' objCtrl2's total. Kinds are matched case-insensitively. For any other kind,
        ' dblOthVisaMoney stays 0 and strOthType stays empty, so a non-zero claim total produces a
        ' mismatch line.
        If TBOtherUnitFlag.Value <> Nothing AndAlso strUnitKey <> Nothing Then '有加入集體部分

            Select Case LCase(strDefKidNum)
                Case LCase("Extra")
                    strOthType = "值班費"
                    strSql = " Select Sum(acpExtMoney) From actPayExtra Where acmYear =" & intDefYear & " And acpExtNo In (" & strUnitKey & ")"
                    dblOthVisaMoney = MsDbFun.GetDbVal(strSql, Nothing, Nothing, Nothing, -1)

                Case LCase("Travel")
                    strOthType = "差旅費"
                    ' The travel key list goes through SplitUnitKeys to the data layer, rather
                    ' than being put into SQL text as the other two kinds are.
                    dblOthVisaMoney = DB.BaseSql.DAT.BasePayVal.GetPayDtlTrlMoneyVal(intDefYear, SplitUnitKeys(strUnitKey))
                Case LCase("STrl")
                    strOthType = "短差費"
                    strSql = " Select Sum(acpExtMoney) From actPayExtraTrl Where acmYear =" & intDefYear & " And acpExtNo In (" & strUnitKey & ")"
                    dblOthVisaMoney = MsDbFun.GetDbVal(strSql, Nothing, Nothing, Nothing, -1)

            End Select

            dblVisaMoney = objCtrl2.GetVisaTotalMoney

            '檢查總金額是否一致 
            If dblOthVisaMoney <> dblVisaMoney Then
                If strCheck <> "" Then strCheck = strCheck & vbCrLf
                ' The comparison is exact equality of Double values. "#,0" prints 12345 as
                ' "12,345".
                strCheck = strCheck & strOthType & "資料總金額($" & Format(dblOthVisaMoney, "#,0") & ")，與報支總金額($" & Format(dblVisaMoney, "#,0") & ")不相符，請確認金額。"
            End If

        End If

#End Region

#Region "檢查狀態"
        '20170821限制修改時
        If CDbl(strDefUserLevel) > 2 Then '1收支帳號,2系統管理者帳號,3業務單位帳號,4會計帳號 

            ' Only users above level 2 get these checks. The query reads the accounting and unit
            ' review flags from actMain and the acmProdAssFlag from the actMainProd row with
            ' acmNo1 0.
            strSql = " Select MP.acmProdAssFlag, MP.acmProdAssDate, MP.acmProdAssUser  " & vbCrLf _
                   & "           , M.acmPassFlag, M.acmPassDate, M.acmPassUser  " & vbCrLf _
                   & "           , M.acmUnitPassFlag, M.acmUnitPassDate, M.acmUnitPassUser   " & vbCrLf _
                   & "           , (Select count(*) From actPayVisa PVD Where PVD.acmYear=M.acmYear And (PVD.acmNo=M.acmNo Or PVD.acmNoPrv=M.acmNo)  ) As PCnt " & vbCrLf _
                   & "       From actMain M " & vbCrLf _
                   & "               Left Join actMainProd MP On MP.acmYear=M.acmYear And MP.acmNo=M.acmNo And MP.acmNo1=0  " & vbCrLf _
                   & "           Where M.acmYear= " & intDefYear & " And M.acmNo=" & objCtrl1.GetAcmNo

            Dim chkDT As DataTable = MsDbFun.GetDbTable(strSql, Nothing, Nothing, Nothing, -1)
            If chkDT.Rows.Count > 0 Then
                Select Case strModFlag  '資料狀態要判斷，若增加，則不用，若為LOAD原資料才需要判斷 

                    ' Mode "2" adds no message here.
                    Case "2" '修改時

                    Case "3" '刪除時
                        ' Appending "" turns a null flag into "", so a null counts as not
                        ' reviewed.
                        If chkDT.Rows(0)("acmPassFlag") & "" = "1" Then
                            If strCheck <> "" Then strCheck = strCheck & vbCrLf
                            strCheck = strCheck & "資料已被審核，無法變更。"
                        End If

                    Case "5" '20170821會計修改時
                        If chkDT.Rows(0)("acmPassFlag") & "" = "1" OrElse chkDT.Rows(0)("acmProdAssFlag") & "" = "1" Then
                            If strCheck <> "" Then strCheck = strCheck & vbCrLf
                            strCheck = strCheck & "資料已被審核，無法變更。"
                        End If

                    Case Else
                        ' In any other mode, any one of the three flags blocks the change.
                        If (chkDT.Rows(0)("acmPassFlag") & "" = "1" OrElse chkDT.Rows(0)("acmProdAssFlag") & "" = "1") OrElse chkDT.Rows(0)("acmUnitPassFlag") & "" = "1" Then
                            If strCheck <> "" Then strCheck = strCheck & vbCrLf
                            strCheck = strCheck & "資料已被審核，無法變更。"
                        End If
                End Select
            End If

        End If
#End Region

        '20190102 傳過身分到會計傳票檢查
        If strSentFlag = "1" Then
            ' Cases that have been passed on (strSentFlag "1") are also checked against the
            ' accounting side.
            Dim strChkRe As String = ChkAccSatatus()
            If strChkRe <> "OK" Then
                If strCheck <> "" Then strCheck = strCheck & vbCrLf
                strCheck = strCheck & strChkRe
            End If
        End If

        If strCheck = "" Then strCheck = "OK"
        Return strCheck

    End Function

    '刪除資料，找出對應的子檔資料 
    Private Function UpdateDeleteData() As String
        '開啟連結 
        Dim cnSQL As SqlClient.SqlConnection = MsDbFun.NewConn()

        ' Opens one connection and one transaction shared by all the deletes. Pay-visa rows are
        ' read first, then accounting copies are removed if the case was passed on, and each
        ' control deletes its data. After that, linked other-unit rows are released, the final
        ' flag is updated, the rows are read again and budgets are checked before the commit.
        cnSQL.Open()
        Dim cmdSQL As SqlClient.SqlCommand = cnSQL.CreateCommand 'cmdsql=connection的Command pattern
        cmdSQL.CommandType = CommandType.Text 'cmdType 設為文字
        Dim FTrans As SqlClient.SqlTransaction = cnSQL.BeginTransaction
        cmdSQL.Connection = cnSQL 'Comm的connect=connection
        cmdSQL.Transaction = FTrans
        Try
            '先找出旗下代墊帳目開啟資料 
            Dim visaDT As DataTable = ActDataFun.GetActPayVisaDT(intDefYear, objCtrl1.GetAcmNo, intDefYear, "1", True, cnSQL, FTrans)

            If strSentFlag = "1" Then '20170310刪除掉會計庫的資料
                '先刪除會計庫的資料
                PayVisaToAccData.DeleteAccVisaData(intDefYear, objCtrl1.GetAcmNo, , , intDefYear, "1", , , cmdSQL, cnSQL, FTrans)
            End If

            ' objCtrl1 and objCtrl2 are called directly, while the other controls are skipped when
            ' they are Nothing.
            objCtrl1.DeleteData(, FTrans)     '刪除前，亦檢查已開帳單科目不可刪除
            objCtrl2.DeleteData(, FTrans)     '刪除前，亦檢查已開帳單科目不可刪除
            If objCtrl3 IsNot Nothing Then objCtrl3.DeleteData(, FTrans)     '刪除主題產出資料 
            If objCtrl4 IsNot Nothing Then objCtrl4.DeleteData(, FTrans)
            If objCtrl5 IsNot Nothing Then objCtrl5.DeleteData(, FTrans)
            If objCtrl6 IsNot Nothing Then objCtrl6.DeleteData(, FTrans)
            If objCtrl7 IsNot Nothing Then objCtrl7.DeleteData(, FTrans)
            If objCtrl8 IsNot Nothing Then objCtrl8.DeleteData(, FTrans)
            If objCtrl9 IsNot Nothing Then objCtrl9.DeleteData(, FTrans)

            ' Frees the rows linked to the case, also on a later visit when no hand-over (strUnitKey) is open.
            UpdateOtherUnitData(intDefYear, objCtrl1.GetAcmNo, intDefYear, "1", strUnitKey, , , False, , , FTrans)

            '改變主檔資料
            UpdateMyFinalFlag(intDefYear, objCtrl1.GetAcmWordNum, IIf(CBAccPassFlag.Checked, "1", "0"), objCtrl1.GetPassDate, Nothing, "12", cmdSQL, cnSQL, FTrans)

            '整理帳號 
            Dim allVisaDT As DataTable = ActDataFun.GetActPayVisaDT(intDefYear, objCtrl1.GetAcmNo, intDefYear, "1", cnSQL, FTrans)
            ' Rows read before the deletes are merged with rows read after and made distinct. The
            ' budget check therefore covers accounts that were removed as well as those that
            ' remain.
            visaDT.Merge(allVisaDT)
            visaDT = DataTableFun.GetDistinctDT(visaDT)
            '根據設定檢查科目是否超支月份
            Dim vCheckOverBudgetMonth As String = System.Configuration.ConfigurationManager.AppSettings("CheckOverBudgetMonth") & ""
            ' Setting "1" selects the monthly overspend check; a missing key becomes "" and
            ' selects the overall check.
            If vCheckOverBudgetMonth = "1" Then
                ActCheckBudget.CheckOverBudget(visaDT, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.OverBudgetMonth, cnSQL, , FTrans)
            Else
                ActCheckBudget.CheckOverBudget(visaDT, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.OverBudget, cnSQL, , FTrans)
            End If

            ' The commit comes only after the budget check, so an exception in any earlier step
            ' leaves everything uncommitted.
            FTrans.Commit()

            Return "Y"
        Catch ex As Exception
            ' Any error is reported to the user and turned into "N"; success returns "Y".
            WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            '關閉資料庫連結 
            cmdSQL.Dispose()
            ' Closing the connection without a commit rolls the transaction back.
            cnSQL.Close()
            cnSQL.Dispose()
        End Try
    End Function

End Class
