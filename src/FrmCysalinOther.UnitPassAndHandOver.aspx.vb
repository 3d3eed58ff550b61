' Handles the business unit's pass checkbox on this page and keeps related rows in step with it.
' When the checkbox posts back outside add and edit modes, DepPassProcess writes the pass flag and
' pass date to actMain and actPay. UpdateAcmReadyFlag then refreshes the ready flag for the same
' year and case number. Methods that take an optional command, connection and transaction commit,
' roll back and close these themselves only when their connection helper returns True; otherwise
' errors go back to the caller. UpdateOtherUnitData moves a case's links in one detail table,
' chosen by strDefKidNum, from old rows to the rows named in a key list that SplitUnitKeys parses.
Partial Class FrmCysalinOther
    Inherits System.Web.UI.Page

#Region "業務單位審核"
    Protected Sub CBAcmUnitPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAcmUnitPassFlag.CheckedChanged
        ' The checkbox writes to the database only when the page is in neither add nor edit mode.
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            If CBAcmUnitPassFlag.Enabled = True Then
                ' Runs only when this checkbox raised the postback, checked by comparing the
                ' posted event source with its UniqueID, so a change noticed during another
                ' control's postback writes nothing.
                If Request.Form(postEventSourceID) = CBAcmUnitPassFlag.UniqueID Then
                    ' The pass flag is written first and the ready flag second, both for the case
                    ' number from objCtrl1.
                    DepPassProcess()
                    '更新付現結案碼
                    UpdateAcmReadyFlag()
                End If
            End If
        End If
    End Sub
    '業務單位審核程序
    Private Sub DepPassProcess(Optional ByVal parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, _
                               Optional ByVal parCn As System.Data.SqlClient.SqlConnection = Nothing, _
                               Optional ByVal parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing)
        ' booTempTrans decides who owns the transaction: when True this method commits, rolls back
        ' and disposes below; when False the caller does.
        Dim booTempTrans As Boolean = DB.BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parCn)

        Try
            Dim intAcmNo As Integer = objCtrl1.GetAcmNo
            ' strStrUnitKey stays empty and is passed as-is to both updates.
            Dim strStrUnitKey As String = "", strDepDate As String = ""
            Dim strDepPassDate As String = ""
            ' A case already passed keeps its pass date (the ToolTip's "user｜date" of the row shown).
            If CBAcmUnitPassFlag.ToolTip.IndexOf("｜") > 0 Then strDepDate = CBAcmUnitPassFlag.ToolTip.Split("｜"c)(1)

            ' When checked, an earlier pass date from the ToolTip is reused, else today; when
            ' unchecked, the date is cleared along with the flag.
            If CBAcmUnitPassFlag.Checked = True Then
                If Trim(strDepDate) <> "" Then
                    ' Appending "" turns a Nothing result into an empty string, so a failed
                    ' conversion still reaches the today fallback below.
                    strDepPassDate = ToolsFun.WebDateFun.StrToDate(strDepDate, 0) & ""
                End If
                If strDepPassDate = "" Then
                    ' Falls back to today's date when the case was not passed yet.
                    strDepPassDate = Date.Today.Date
                End If
            Else
                strDepPassDate = ""
            End If

            '更新支出單位核64結帳
            '2015/07/03 修正廠商核結時，將單位核結也一併更新
            DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain", intDefYear, intAcmNo, _
                                                         IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strDepPassDate, _
                                                         strLoginUserName, _
                                                         0, _
                                                         -1, -1, _
                                                         strStrUnitKey, parCn, parSqlCm, parSqlTrans, Nothing)
            '更新請款單位核64結帳
            DB.BaseSql.DAT.BasePayMDL.UpdateAcpUnitPassFlag("actPay", intDefYear, intAcmNo, _
                                                            IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strDepPassDate, _
                                                            strLoginUserName, _
                                                            -1, _
                                                            -1, -1, _
                                                            intDefYear, 1, -1, _
                                                            strStrUnitKey, parCn, parSqlCm, parSqlTrans)

            ' Both updates above use the same command, connection and transaction, so this commit
            ' applies them together.
            If booTempTrans Then parSqlTrans.Commit()

        Catch ex As Exception
            If booTempTrans Then
                ' With an owned transaction the error is shown and rolled back but not rethrown;
                ' otherwise it is rethrown so the caller can roll back its own transaction.
                ToolsFun.WebMsgFun.Show(ex.Message)
                parSqlTrans.Rollback()

            Else
                Throw ex
            End If
        Finally
            If booTempTrans Then
                '公用方法，呼叫關閉連結Sqlserver
                parSqlCm.Dispose() : ToolsFun.MsDbFun.CloseConn(parCn)
            End If
        End Try
    End Sub

    '載入排序資料
    Private Sub LoadSortData()
        ' Every sort change reloads through the same path: clear the grid index, then rebind.
        ClearGrid1Index()
        BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub
    Protected Sub DDLSortAccPassFlag_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLSortAccPassFlag.SelectedIndexChanged
        LoadSortData()
    End Sub

    '更新電訪,出差,國內交流的虛擬檔 的案件相關資料
    Private Sub UpdateOtherUnitData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, _
                                    ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, _
                                    ByVal parUnitKey As String, _
                                    Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcmNo2 As Integer = 0, _
                                    Optional ByVal parUpdateFlag As Boolean = True, _
                                    Optional ByVal parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, _
                                    Optional ByVal parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, _
                                    Optional ByVal parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing)
        Dim sqlstr As String = ""
        ' Each key gets its own parameter name; for example, keys "A1" and "B2" give
        ' "@acpExtNo0,@acpExtNo1" for the In list.
        Dim lstUnitKeys As System.Collections.Generic.List(Of String) = SplitUnitKeys(parUnitKey)
        Dim lstUnitKeyParams As New System.Collections.Generic.List(Of String)
        For i As Integer = 0 To lstUnitKeys.Count - 1
            lstUnitKeyParams.Add("@acpExtNo" & i)
        Next
        Dim strUnitKeyParams As String = String.Join(",", lstUnitKeyParams)

        '依種類,更新電訪,出差,國內交流的虛擬檔 
        Select Case LCase(strDefKidNum)
            Case LCase("Extra")   '清除電訪副檔-將此次abrMain1的acmNo,acpPayyear,acpPayno清空
                ' The first statement unlinks the rows now tied to this case and payment, matching
                ' acmYear, acmNo, acmNo1, acpPayYear and acpPayNo exactly, before the second
                ' relinks the listed keys.
                sqlstr = " Update actPayDtlExtra Set acmNo= Null, acmNo1=Null, acpPayYear=Null, acpPayNo=Null
                   Where acmYear=" & parAcmYear & " And  acmNo=" & parAcmNo & " And acmNo1=" & parAcmNo1 & "
                        And  acpPayYear=" & parAcpPayYear & " And acpPayNo=" & parAcpPayNo & vbCrLf
                ' With parUpdateFlag False, or no key listed, only the clearing statement is built.
                If parUpdateFlag = True AndAlso lstUnitKeys.Count > 0 Then
                    '新增電訪副檔-將此次abrMain1的acmNo,acpPayyear,acpPayno 放入
                    ' 2013/3/29 增加acpExtNo某領隊的AcmNo1, AcmNo2也要一併更新
                    sqlstr &= "; Update actPayDtlExtra Set acmNo=" & parAcmNo & ", acmNo1=" & parAcmNo1 & "
                       , acpPayYear=" & parAcpPayYear & ", acpPayNo=" & parAcpPayNo & "
                   Where acmYear=" & parAcmYear & " And acpExtNo In (" & strUnitKeyParams & ")"
                End If
            Case LCase("Travel") '清除出差虛檔-將此次abrMain1的acmNo,acpPayyear,acpPayno清空
                ' Travel clearing also nulls acvNo, acvNo1 and acvSubNo, which the relinking
                ' statement does not set.
                sqlstr = " Update actPayDtlTrl Set acmNo= Null, acvNo=Null, acmNo1=Null, acvNo1=Null, acpPayYear=Null, acpPayNo=Null, acvSubNo=Null 
                   Where acmYear=" & parAcmYear & " And  acmNo=" & parAcmNo & " And acmNo1=" & parAcmNo1 & "
                        And  acpPayYear=" & parAcpPayYear & " And acpPayNo=" & parAcpPayNo & vbCrLf
                If parUpdateFlag = True AndAlso lstUnitKeys.Count > 0 Then
                    '新增出差虛檔-將此次abrMain1的acmNo,acpPayyear,acpPayno 放入
                    sqlstr &= "; Update actPayDtlTrl Set acmNo=" & parAcmNo & ", acmNo1=" & parAcmNo1 & "
                       , acpPayYear=" & parAcpPayYear & ", acpPayNo=" & parAcpPayNo & "
                   Where acmYear=" & parAcmYear & " And acpExtNo In (" & strUnitKeyParams & ")"
                End If
            Case LCase("STrl")  '清除國內交流虛檔-將此次abrMain1的acmNo,acpPayyear,acpPayno清空
                sqlstr = " Update actPayDtlExtraTrl Set acmNo= Null, acmNo1=Null, acpPayYear=Null, acpPayNo=Null
                   Where acmYear=" & parAcmYear & " And  acmNo=" & parAcmNo & " And acmNo1=" & parAcmNo1 & "
                        And  acpPayYear=" & parAcpPayYear & " And acpPayNo=" & parAcpPayNo & vbCrLf
                If parUpdateFlag = True AndAlso lstUnitKeys.Count > 0 Then
                    '新增國內交流虛檔-將此次abrMain1的acmNo,acpPayyear,acpPayno 放入
                    sqlstr &= "; Update actPayDtlExtraTrl Set acmNo=" & parAcmNo & ", acmNo1=" & parAcmNo1 & "
                       , acpPayYear=" & parAcpPayYear & " , acpPayNo=" & parAcpPayNo & "
                   Where acmYear=" & parAcmYear & " And acpExtNo In (" & strUnitKeyParams & ")"
                End If
        End Select

        ' In VB an empty string equals Nothing, so an unmatched kind skips the database entirely.
        If sqlstr <> Nothing Then
            Dim booTempTrans As Boolean = _
                MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn)
            With parSqlCm
                .CommandText = sqlstr
                .CommandType = CommandType.Text
            End With
            ' Parameters are attached only when the relinking statement may be present; the
            ' clearing statement uses literal values.
            If parUpdateFlag = True Then
                For i As Integer = 0 To lstUnitKeys.Count - 1
                    ' A caller's command may already hold a parameter of this name, so it is
                    ' removed first to avoid a duplicate name.
                    If parSqlCm.Parameters.Contains(lstUnitKeyParams(i)) Then parSqlCm.Parameters.RemoveAt(lstUnitKeyParams(i))
                    parSqlCm.Parameters.AddWithValue(lstUnitKeyParams(i), lstUnitKeys(i))
                Next
            End If

            Try
                'SqlServer更新
                ToolsFun.MsDbFun.GetDbExec(parSqlCm, Nothing, Nothing, -1)
                If booTempTrans Then parSqlTrans.Commit()
            Catch ex As Exception
                ' An owned transaction is rolled back first; either way the caller gets the error.
                If booTempTrans Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally
                If booTempTrans = True Then
                    ' Only objects this method opened are closed; a caller's connection stays
                    ' open.
                    parSqlCm.Dispose() : parSqlCn.Close() : parSqlCn.Dispose()
                End If
            End Try
        End If

    End Sub

    '拆解逗號分隔的單位鍵值
    Private Shared Function SplitUnitKeys(ByVal parUnitKey As String) As System.Collections.Generic.List(Of String)
        Dim lstKeys As New System.Collections.Generic.List(Of String)
        ' Appending "" turns Nothing into an empty string, whose single empty item is dropped
        ' below, giving an empty list.
        For Each strItem As String In Split(parUnitKey & "", ",")
            Dim strKey As String = Trim(strItem)
            ' A quoted key is unwrapped and doubled quotes are undone; for example " 'O''B' "
            ' becomes O'B. A lone "'" is kept, and "''" becomes empty and is dropped.
            If strKey.Length >= 2 AndAlso strKey.StartsWith("'") AndAlso strKey.EndsWith("'") Then
                strKey = strKey.Substring(1, strKey.Length - 2).Replace("''", "'")
            End If
            If strKey <> "" Then lstKeys.Add(strKey)
        Next
        Return lstKeys
    End Function

    '更新付現際結案碼
    Private Sub UpdateAcmReadyFlag()
        ' If DepPassProcess owned its transaction and failed, it showed the error without
        ' rethrowing, so this update still runs; it passes no command, connection or transaction.
        DB.BaseSql.DAT.BaseAct.UpdatePayReadyFlag("actPayStage", "actPay", intDefYear, objCtrl1.GetAcmNo,
                                   0, 0, intDefYear, 1, 0, Nothing, Nothing, Nothing)
    End Sub
#End Region
End Class
