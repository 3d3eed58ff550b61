Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.WebControls

Imports DB
Imports DB.Pay
Imports DB.Base.BasePayMDL
Imports DB.Base.BasePayFun
Imports DB.Base.BaseActFun
Imports DB.SystemData
Imports MyDBTools.DBSQLTool
Imports ToolsFun.ClsBase
Imports DB.BasicData
Imports DB.ActComFun.DAT
Imports ToolsFun
Imports AppCtrls

Partial Public Class FrmCaseApply
    Inherits System.Web.UI.Page




    ''' <summary>
    ''' Runs only in browse mode, only while the box is enabled, and only when the posted event
    ''' source is this box's UniqueID. It checks the case with ChkPlanOulDataM, which returns "OK"
    ''' or a message to show. On "OK" the pass flags are written first and the ready flags are
    ''' updated after that. DepPassProcess catches its own errors, so the ready flag update runs
    ''' whether or not that transaction committed.
    ''' </summary>
    Protected Sub CBAcmUnitPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAcmUnitPassFlag.CheckedChanged
        Dim strOKFlag As String

        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            If Me.CBAcmUnitPassFlag.Enabled = True Then
                If Request.Form(postEventSourceID) = Me.CBAcmUnitPassFlag.UniqueID Then
                    ' The case number is read from TBAcmWordNum's ToolTip and the word number from
                    ' its Text.
                    strOKFlag = CoreFun.ChkPlanOulDataM(Me.intDefYear, CInt(Me.TBAcmWordNum.ToolTip), Me.TBAcmWordNum.Text)

                    If strOKFlag = "OK" Then
                        DepPassProcess()
                        UpdateAcmReadyFlag()

                    Else
                        WebMsgFun.Show(strOKFlag)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the unit pass flag to actMain and, when the matching boxes are checked, to actMain2
    ''' and actPay. All writes share one connection, command and transaction, so they commit
    ''' together or roll back together.
    ''' </summary>
    Private Sub DepPassProcess()
        Dim cn As SqlClient.SqlConnection
        Dim cmd As SqlClient.SqlCommand
        Dim tr As SqlClient.SqlTransaction
        Dim blnHasTrans As Boolean

        Dim strPassDate As String
        Dim strSavePass As String
        Dim chkBox As CheckBox


        Dim intTmpTrlNo As Integer
        Dim intBidFlag As Integer

        blnHasTrans = CheckConnection(cmd, tr, cn)

        Try
            strPassDate = ""
            ' A checked box stores today's date as the pass date. An unchecked box stores an empty
            ' date with flag "0".
            If Me.CBAcmUnitPassFlag.Checked = True Then
                If strPassDate = "" Then
                    strPassDate = Date.Today.Date
                End If
            Else
                strPassDate = ""
            End If
            DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag _
                        ("actMain", intDefYear, CInt(Val(TBAcmWordNum.ToolTip)), _
                        IIf(Me.CBAcmUnitPassFlag.Checked, "1", "0"), strPassDate, strLoginUserName, 0, -1, -1, Nothing, cn, cmd, tr)

            intTmpTrlNo = 0
            intBidFlag = 0

            ' CBEPayment is locked once the pass flag is processed, whether the flag was set or
            ' cleared. A page without that box skips this step.
            chkBox = Me.FindControl("CBEPayment")
            If Not (chkBox Is Nothing) Then
                chkBox.Enabled = False
            End If

            ' The auto-bid copy in actMain2 is written only when CBAutoBid exists and is checked.
            ' That also sets intBidFlag to 1 for the payment update below.
            chkBox = Me.FindControl("CBAutoBid")
            If Not (chkBox Is Nothing) Then
                If chkBox.Checked Then


                    DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag _
                                ("actMain2", intDefYear, CInt(Val(TBAcmWordNum.ToolTip)), _
                                IIf(Me.CBAcmUnitPassFlag.Checked, "1", "0"), strPassDate, strLoginUserName, 0, -1, -1, Nothing, cn, cmd, tr)

                    intBidFlag = 1

                End If
            End If

            chkBox = Me.FindControl("CBAutoTempPay")
            If Not (chkBox Is Nothing) Then
                If chkBox.Checked Then

                    ' The payment row is passed intBidFlag, so it is 1 when the actMain2 write ran
                    ' and 0 otherwise. intTmpTrlNo is always 0 here.
                    DB.BaseSql.DAT.BasePayMDL.UpdateAcpUnitPassFlag _
                            ("actPay", Me.intDefYear, CInt(Val(TBAcmWordNum.ToolTip)), _
                             IIf(Me.CBAcmUnitPassFlag.Checked, "1", "0"), strPassDate, strLoginUserName, -1, intTmpTrlNo, intBidFlag, Me.intDefYear, 1, -1, Nothing, cn, cmd, tr)

                End If
            End If

            tr.Commit()


        Catch ex As Exception
            ' On any failure every write above is undone and the message is shown, not rethrown.
            tr.Rollback()
            WebMsgFun.Show(ex.Message)
        Finally
            tr.Dispose()
            cmd.Dispose()
            cn.Close()
            cn.Dispose()

        End Try
    End Sub

    ''' <summary>
    ''' Reloads the grid for the selected month, using that month as both start and end. It then
    ''' restores a page and a row, shows that row's details and passes its case number to objCtrl2.
    ''' </summary>
    Private Sub SetDataGridPage(ByVal parPageIndex As Integer, ByVal parRecIndex As Integer)
        Dim intPageIndex As Integer
        Dim intRecCount As Integer
        Dim TmpTable1 As DataTable = New DataTable
        Dim intSelectRec As Integer

        intPageIndex = Me.DataGrid1.CurrentPageIndex

        ' A numeric 0 passes the department as the fifth argument (work unit). Any other value
        ' passes it as the sixth (budget unit).
        If strLoadSortDepFlag = 0 Then
            TmpTable1 = LoadGrid1Data(-1, Nothing, CInt(Me.DDLSortMonth.SelectedValue), CInt(Me.DDLSortMonth.SelectedValue), Me.DDLSortDep.SelectedValue, Nothing, Nothing, _
            FrmSearch.FindWhere(TBFindSql.Value), Nothing)
        Else
            TmpTable1 = LoadGrid1Data(-1, Nothing, CInt(Me.DDLSortMonth.SelectedValue), CInt(Me.DDLSortMonth.SelectedValue), Nothing, Me.DDLSortDep.SelectedValue, Nothing, _
            FrmSearch.FindWhere(TBFindSql.Value), Nothing)
        End If


        If TmpTable1.Rows.Count > 0 Then
            Me.DataGrid1.DataSource = TmpTable1
            ' Items.Count and PageCount are read before DataBind, so they describe the grid as it
            ' was last bound. An out-of-range page is clamped to the last page.
            If parRecIndex >= 0 AndAlso parRecIndex <= Me.DataGrid1.Items.Count - 1 Then
                Me.DataGrid1.SelectedIndex = parRecIndex
                If parPageIndex <= Me.DataGrid1.PageCount - 1 Then
                    Me.DataGrid1.CurrentPageIndex = parPageIndex
                Else
                    Me.DataGrid1.CurrentPageIndex = Me.DataGrid1.PageCount - 1
                End If
            Else
                If parPageIndex <= Me.DataGrid1.PageCount - 1 Then
                    Me.DataGrid1.CurrentPageIndex = parPageIndex
                Else
                    Me.DataGrid1.CurrentPageIndex = Me.DataGrid1.PageCount - 1
                End If
                ' If the requested row is out of range, the last row of the page is selected.
                Me.DataGrid1.SelectedIndex = Me.DataGrid1.Items.Count - 1
            End If


            Me.DataGrid1.DataBind()


            ' Converts the page-relative selection to a table row. For example, page size 10, page
            ' index 2 and selected index 3 give row 23.
            intSelectRec = (Me.DataGrid1.PageSize * Me.DataGrid1.CurrentPageIndex + Me.DataGrid1.SelectedIndex)
            ShowGridSelectData(TmpTable1.Rows(intSelectRec))

            Me.objCtrl2.SetDefAcmNo = CInt(TmpTable1.Rows(intSelectRec)("acmNo"))
        Else
            ' An empty result clears the stored index and binds the empty table, so no details are
            ' shown.
            ClearGrid1Index()
            Me.DataGrid1.DataSource = TmpTable1
            Me.DataGrid1.DataBind()
        End If


    End Sub

    Protected Sub DDLSortPassFlag_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortPassFlag.SelectedIndexChanged
        LoadSortData()

    End Sub

    Private Sub LoadSortData()
        ClearGrid1Index()
        ' Always filters by budget unit, with the selected month as both start and end.
        BindGrid1Data(-1, Nothing, CInt(Me.DDLSortMonth.SelectedValue), CInt(Me.DDLSortMonth.SelectedValue), _
                        Nothing, Me.DDLSortDep.SelectedValue, Nothing, Nothing, Nothing)
    End Sub

    Private Sub AutoSetBgtDepData()
        ' The budget department on objCtrl2 is keyed by the selected item's text and set to its
        ' value.
        Me.objCtrl2.SetBgtDep(Me.DDLWorkDep.SelectedItem.Text) = Me.DDLWorkDep.SelectedValue
    End Sub

    Protected Sub DDLWorkDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLWorkDep.SelectedIndexChanged
        AutoSetBgtDepData()
        ' The budget department is set first, then the staff list is reloaded for the new
        ' department.
        Call LoadDDLStaffData()
    End Sub

    Private Function GetWorkUserTel(ByVal parAcmEmpNo As String) As String
        Dim objCmm As SqlClient.SqlCommand
        Dim strSqlCmdText As String

        ' Single quotes in the code are doubled so the value stays inside the SQL literal. payTel1
        ' is used unless it is null, then payTel2. Only rows with payKind '1' match.
        strSqlCmdText = " Select IsNull(payTel1, payTel2) As Tel From basPayName Where payCode='" & Replace(parAcmEmpNo, "'", "''") & "' And payKind='1' "

        ' Appending "" turns a null or missing result into "".
        Return (MsDbFun.GetDbVal(strSqlCmdText) & "")
    End Function


    Private Sub DeleteMainTrl()
        Dim strSqlCmdText As String

        ' One batch deletes the header, detail and staff rows for the current year and
        ' intUnitTrlNo. No transaction is used, and errors are shown, not thrown.
        strSqlCmdText = " Delete From actMainTrl Where acmYear=" & intDefYear & " And acmTrlNo=" & intUnitTrlNo & vbCrLf & _
                        ";  Delete From actDtlTrl Where acmYear=" & intDefYear & " And acmTrlNo=" & intUnitTrlNo & vbCrLf & _
                        ";  Delete From actTrlStaff Where acmYear=" & intDefYear & " And acmTrlNo=" & intUnitTrlNo & vbCrLf

        Try
            MsDbFun.GetDbExec(strSqlCmdText)

        Catch ex As Exception
            WebMsgFun.Show(ex.Message)

        End Try

    End Sub


    ''' <summary>
    ''' Links the row for intUnitTrlNo to the current case number. When ChecMSDbCon returns True,
    ''' this method commits, rolls back and disposes. Otherwise the caller's transaction is left
    ''' open and errors are rethrown to the caller.
    ''' </summary>
    Private Sub UpdateMainTrl(Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing, Optional ByVal parCn As SqlClient.SqlConnection = Nothing)
        Dim strSqlCmdText As String
        Dim blnHasTrans As Boolean

        strSqlCmdText = " Update actMainTrl Set acmNo=" & TBAcmWordNum.ToolTip & " Where acmYear=" & intDefYear & " And acmTrlNo=" & intUnitTrlNo & vbCrLf


        blnHasTrans = DB.BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        Try
            parSqlCm.CommandText = strSqlCmdText

            MsDbFun.GetDbExec(parSqlCm)

            parSqlCm.Parameters.Clear()

            If blnHasTrans Then
                parTrans.Commit()
            End If

        Catch ex As Exception
            If blnHasTrans Then
                parTrans.Rollback()
                WebMsgFun.Show(ex.Message)
            Else
                Throw ex

            End If

        Finally
            If blnHasTrans Then

                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Reverses UpdateMainTrl by setting acmNo to Null on every row of this year that points at the
    ''' current case. Transaction handling is the same as in UpdateMainTrl.
    ''' </summary>
    Private Sub ClearAcmNoMainTrl(Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing, Optional ByVal parCn As SqlClient.SqlConnection = Nothing)
        Dim strSqlCmdText As String
        Dim blnHasTrans As Boolean


        strSqlCmdText = " Update actMainTrl Set acmNo=Null  Where acmYear=" & intDefYear & " And acmNo=" & TBAcmWordNum.ToolTip & vbCrLf


        blnHasTrans = DB.BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        Try
            parSqlCm.CommandText = strSqlCmdText

            MsDbFun.GetDbExec(parSqlCm)

            parSqlCm.Parameters.Clear()

            If blnHasTrans Then
                parTrans.Commit()
            End If

        Catch ex As Exception
            If blnHasTrans Then
                parTrans.Rollback()
                WebMsgFun.Show(ex.Message)
            Else
                Throw ex

            End If

        Finally
            If blnHasTrans Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
    End Sub

    Private Sub FrmCaseApply_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
    End Sub

    Private Sub UpdateAcmReadyFlag()
        ' Trim removes spaces around the ToolTip number before CInt converts it.
        Call DB.BaseSql.DAT.BaseAct.UpdateActReadyFlag("actMainStage", "actMain", intDefYear, CInt(Trim(TBAcmWordNum.ToolTip)), 0, 0)
        Call DB.BaseSql.DAT.BaseAct.UpdateAutoSaveDataReadyFlag(intDefYear, CInt(Trim(TBAcmWordNum.ToolTip)), 0)
    End Sub

End Class
