' Handles part of a fund-control case page: recording the "unit pass" flag and its date,
' re-sorting the grid, relinking detail rows to a pay allocation and checking pay readiness.
' DepPassProcess writes one flag and one date to both the main record and its pay rows.
' UpdateOtherUnitData first unlinks the detail rows tied to an allocation, then links the rows
' named in a key list that SplitUnitKeys parses. The members share page state kept elsewhere in
' the class: objCtrl1's control number, intDefYear, strDefKidNum and strLoginUserName. Each
' database method either joins the caller's command, connection and transaction or opens its own,
' and finishes only what it opened.
Imports DB.BasicData.DAT
Imports DB.ActFun.DAT
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports MyDBTools.DBSQLTool
Imports Sys.BusinessLayer.Info
Imports AppCtrls
Imports ToolsFun
Imports ToolsFun.UserData
Imports DB.BaseSql.DAT

Partial Public Class FrmCaseOther
    Inherits System.Web.UI.Page



    ''' <summary>
    ''' 資金控制--同一撥款單多需上傳項目部份已通過(即 CBAcmUnitPassFlag 已勾選) 
    ''' 則傳入值為1，否則為0 , 檔名 - AcmUnitPassFlag 
    ''' </summary>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parCn"></param>
    ''' <param name="parSqlTrans"></param>
    ''' <remarks></remarks>
    Private Sub DepPassProcess(Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
        Dim blnChkTrnFlag As Boolean = ChecMSDbCon(parSqlCm, parSqlTrans, parCn)   '檢查是否有傳入connection 與 transaction, 若沒有則新化一個connection
        Try

            Dim intAcmNo As Integer        '資金控制編號
            Dim strSQLstring As String
            Dim strDepPassDate As String
            Dim strAcmUnitPassFlagDate As String
            Dim strDtlDate As String


            ' The same control number keys both the main-record update and the pay-row update
            ' below.
            intAcmNo = objCtrl1.GetAcmNo '取得主檔之資金控制編號

            strSQLstring = ""
            strDepPassDate = ""
            strDtlDate = ""
            ' A case passed before keeps its pass date, which the box's tooltip holds as "user｜date".
            If CBAcmUnitPassFlag.ToolTip.IndexOf("｜") > 0 Then
                ' Index 1 is the text after the first "｜". The IndexOf test above needs text
                ' before the separator, so a tooltip that starts with "｜" is ignored.
                strDtlDate = CBAcmUnitPassFlag.ToolTip.Split("｜")(1)
            End If


            '取得同一撥款單多需上傳項目部份已通過日
            If CBAcmUnitPassFlag.Checked Then  '同一撥款單多需上傳項目部份已通過

                If Trim(strDtlDate) <> "" Then
                    ' If StrToDate returns an empty string, the fallback below applies, as it does
                    ' when the tooltip held no date.
                    strDepPassDate = StrToDate(strDtlDate, 0)  '取得日期
                End If

                If strDepPassDate = "" Then '若同一撥款單多需上傳項目部份已通過日尚未設定則
                    ' CStr formats today's date with the current culture. The date part is only
                    ' filled when the box is checked.
                    strDepPassDate = CStr(System.DateTime.Today.Date)          '以當時作業時間為同一撥款單多需上傳項目部份已通過日
                End If

            End If

            ' When the box is unchecked, the date is empty, so the updates below write flag "0"
            ' with no date and clear any stored pass date.
            strAcmUnitPassFlagDate = IIf(Not CBAcmUnitPassFlag.Checked, "", strDepPassDate) '取得同一撥款單多需上傳項目部份已通過日

            '主檔
            UpdateAcmUnitPassFlag("actMain", intDefYear, intAcmNo, IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strAcmUnitPassFlagDate, strLoginUserName, 0, -1, -1, strSQLstring, parCn, parSqlCm, parSqlTrans, Nothing)

            ' The pay rows get the same flag and date as the main record. Both updates share
            ' strSQLstring and the same connection and transaction, so they commit or roll back
            ' together.
            UpdateAcpUnitPassFlag("actPay", intDefYear, intAcmNo, IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strAcmUnitPassFlagDate, strLoginUserName, -1, -1, -1, intDefYear, 1, -1, strSQLstring, parCn, parSqlCm, parSqlTrans)

            ' The transaction is committed only when ChecMSDbCon opened it here. A caller that
            ' passed its own must commit it.
            If blnChkTrnFlag Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            ' When this method owns the transaction, the error is shown on the page and rolled
            ' back, not rethrown. With a caller's transaction, the error is rethrown so the caller
            ' can roll back.
            If blnChkTrnFlag Then
                WebMsgFun.Show(ex.Message)
                parSqlTrans.Rollback()
            Else
                Throw ex
            End If
        Finally
            ' Only a command and connection created here are disposed. Objects passed in by the
            ' caller stay open.
            If blnChkTrnFlag Then
                parSqlCm.Dispose()
                CloseConn(parCn)
            End If
        End Try
    End Sub

    Private Sub LoadSortData()
        ' Item numbers are cleared before the rebind, so the grid is numbered again in the new
        ' order.
        ClearGrid1Index() '清除項次
        BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Protected Sub DDLSortAccPassFlag_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles DDLSortAccPassFlag.SelectedIndexChanged
        ' A change to the sort dropdown rebinds the grid in the selected order.
        LoadSortData()
    End Sub

    ''' <summary>
    ''' 更新其他單位相關資料
    ''' </summary>
    ''' <param name="parAcmYear">資金控制年度</param>
    ''' <param name="parAcmNo">資金控制編號</param>
    ''' <param name="parAcpPayYear">撥付分算年度</param>
    ''' <param name="parAcpPayNo">撥付分算編號</param>
    ''' <param name="parUnitKey">資金運用單位鍵</param>
    ''' <param name="parAcmNo1">撥付分算編號1</param>
    ''' <param name="parAcmNo2">撥付分編號2</param>
    ''' <param name="parUpdateFlag">是否為更新Flag</param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parSqlCn"></param>
    ''' <param name="parSqlTrans"></param>
    ''' <remarks></remarks>
    Private Sub UpdateOtherUnitData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parUnitKey As String, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcmNo2 As Integer = 0, Optional ByVal parUpdateFlag As Boolean = True, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
        Dim strSQL As String = ""
        Dim strKindNum As String
        Dim blnChkTrn As Boolean
        ' The keys arrive as a comma-separated list and are sent as SQL parameters, never placed
        ' into the text.
        Dim lstUnitKeys As List(Of String) = SplitUnitKeys(parUnitKey)
        Dim lstParamNames As New List(Of String)

        ' Builds one parameter name per key. For example, keys "'A1','B2'" give @acpExtNo0 and
        ' @acpExtNo1, and strUnitKeyParams becomes "@acpExtNo0, @acpExtNo1".
        For intIdx As Integer = 0 To lstUnitKeys.Count - 1
            lstParamNames.Add("@acpExtNo" & intIdx)
        Next
        Dim strUnitKeyParams As String = String.Join(", ", lstParamNames.ToArray())

        strKindNum = LCase(strDefKidNum)

        ' strDefKidNum is compared without regard to case. Any value other than Extra, the travel
        ' kinds (Travel, Trl1, Trl2) or STrl leaves strSQL empty, and no statement runs.
        If (strKindNum = LCase("Extra")) Then
            ' The unlink runs first and the relink second. Rows dropped from the key list stay
            ' unlinked, while listed rows end up pointing at this allocation.
            strSQL = " Update actPayDtlExtra Set acmNo= Null, acmNo1=Null, acpPayYear=Null, acpPayNo=Null" & vbCrLf & "                   Where acmYear=" & parAcmYear & " And  acmNo=" & parAcmNo & " And acmNo1=" & parAcmNo1 & vbCrLf & "                        And  acpPayYear=" & parAcpPayYear & " And acpPayNo=" & parAcpPayNo & vbCrLf
            ' When parUpdateFlag is False, or no key is listed, the rows are only unlinked.
            If parUpdateFlag AndAlso lstUnitKeys.Count > 0 Then
                strSQL = strSQL & "; Update actPayDtlExtra Set acmNo=" & parAcmNo & ", acmNo1=" & parAcmNo1 & vbCrLf & "                       , acpPayYear=" & parAcpPayYear & ", acpPayNo=" & parAcpPayNo & vbCrLf _
                    & "                   Where acmYear=" & parAcmYear & " And acpExtNo In (" & strUnitKeyParams & ")"
            End If

        ElseIf (strKindNum = LCase("Travel") OrElse strKindNum = LCase("Trl1") OrElse strKindNum = LCase("Trl2")) Then
            ' Travel rows also lose acvNo, acvNo1 and acvSubNo here, and the relink below does not
            ' set those fields again.
            strSQL = " Update actPayDtlTrl Set acmNo= Null, acvNo=Null, acmNo1=Null, acvNo1=Null, acpPayYear=Null, acpPayNo=Null, acvSubNo=Null " & vbCrLf & "                   Where acmYear=" & parAcmYear & " And  acmNo=" & parAcmNo & " And acmNo1=" & parAcmNo1 & vbCrLf & "                        And  acpPayYear=" & parAcpPayYear & " And acpPayNo=" & parAcpPayNo & vbCrLf
            If parUpdateFlag AndAlso lstUnitKeys.Count > 0 Then
                strSQL = strSQL & "; Update actPayDtlTrl Set acmNo=" & parAcmNo & ", acmNo1=" & parAcmNo1 & vbCrLf & "                       , acpPayYear=" & parAcpPayYear & ", acpPayNo=" & parAcpPayNo & vbCrLf _
                    & "                   Where acmYear=" & parAcmYear & " And acpExtNo In (" & strUnitKeyParams & ")"
            End If

        ElseIf (strKindNum = LCase("STrl")) Then
            strSQL = " Update actPayDtlExtraTrl Set acmNo= Null, acmNo1=Null, acpPayYear=Null, acpPayNo=Null" & vbCrLf & "                   Where acmYear=" & parAcmYear & " And  acmNo=" & parAcmNo & " And acmNo1=" & parAcmNo1 & vbCrLf & "                        And  acpPayYear=" & parAcpPayYear & " And acpPayNo=" & parAcpPayNo & vbCrLf
            If parUpdateFlag AndAlso lstUnitKeys.Count > 0 Then
                strSQL = strSQL & "; Update actPayDtlExtraTrl Set acmNo=" & parAcmNo & ", acmNo1=" & parAcmNo1 & vbCrLf & "                       , acpPayYear=" & parAcpPayYear & " , acpPayNo=" & parAcpPayNo & vbCrLf & "                   Where acmYear=" & parAcmYear & " And acpExtNo In (" & strUnitKeyParams & ")"
            End If

        End If
        ' In Visual Basic, comparing a string with Nothing treats Nothing as "", so an unmatched
        ' kind skips the whole block.
        If strSQL <> Nothing Then
            ' True means the connection and transaction were created here, so this method
            ' commits, rolls back and disposes them. Otherwise the caller owns them. Either way
            ' errors are rethrown to the caller.
            blnChkTrn = CheckConnection(parSqlCm, parSqlTrans, parSqlCn)
            With parSqlCm
                .CommandText = strSQL
                .CommandType = CommandType.Text
                ' A command passed in by the caller may still hold parameters with these names
                ' from an earlier call. They are removed before being added again, so AddWithValue
                ' cannot add a duplicate.
                For intIdx As Integer = 0 To lstUnitKeys.Count - 1
                    If .Parameters.Contains(lstParamNames(intIdx)) Then
                        .Parameters.RemoveAt(lstParamNames(intIdx))
                    End If
                    .Parameters.AddWithValue(lstParamNames(intIdx), lstUnitKeys(intIdx))
                Next
            End With
            Try
                ' Both statements run as one batch on the same command.
                GetDbExec(parSqlCm)
                If blnChkTrn Then
                    parSqlTrans.Commit()
                End If
            Catch ex As Exception
                If blnChkTrn Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally
                If blnChkTrn Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
        End If


    End Sub

    ''' <summary>
    ''' Turns a key list into plain values. For example, " 'O''Neil' , B7 ,," gives "O'Neil" and
    ''' "B7": surrounding quotes are stripped, doubled quotes become one, and blank items are
    ''' dropped.
    ''' </summary>
    Private Function SplitUnitKeys(ByVal parUnitKey As String) As List(Of String)
        Dim lstKeys As New List(Of String)
        If String.IsNullOrEmpty(parUnitKey) Then
            ' A null or empty input gives an empty list, so the caller runs only the unlink
            ' statement.
            Return lstKeys
        End If
        For Each strItem As String In parUnitKey.Split(","c)
            Dim strKey As String = Trim(strItem)
            ' Quotes are stripped only when the trimmed item both starts and ends with one. An
            ' unquoted item is kept as it is.
            If strKey.Length >= 2 AndAlso strKey.StartsWith("'") AndAlso strKey.EndsWith("'") Then
                strKey = strKey.Substring(1, strKey.Length - 2).Replace("''", "'")
            End If
            If strKey <> "" Then
                lstKeys.Add(strKey)
            End If
        Next
        Return lstKeys
    End Function

    Private Sub UpdateAcmReadyFlag()
        '檢查資金控制是否已可撥付經費
        Call UpdatePayReadyFlag("actPayStage", "actPay", intDefYear, objCtrl1.GetAcmNo, 0, 0, intDefYear, 1, 0, Nothing, Nothing, Nothing)
    End Sub
End Class
