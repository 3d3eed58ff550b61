Imports System.Data
Imports System.Data.SqlClient
Imports ToolsFun

Namespace DB.ActComFun.DAT
    ''' <summary>Checks and links shared by the case pages.</summary>
    Public Module CoreFun

        ''' <summary>Links the case's budget-visa lines to the prior (補) case named by its 動支編號 (0 when there is none).</summary>
        Public Sub UpdateAcmNoPrvInActVisa(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal strTopWordNum As String, _
                                           Optional ByVal cmd As SqlCommand = Nothing, Optional ByVal cn As SqlConnection = Nothing, _
                                           Optional ByVal tr As SqlTransaction = Nothing)
            MsDbFun.Exec(tr, "UPDATE actVisa SET acmNoPrv=ISNULL((SELECT MAX(P.acmNo) FROM actMain P WHERE P.acmYear=@p0 AND P.acmWordNum=@p2), 0)" & _
                         " WHERE acmYear=@p0 AND acmNo=@p1", intYear, intAcmNo, strTopWordNum & "")
        End Sub

        ''' <summary>
        ''' Checks a case's budget-visa lines before the unit approves it: each line's unit, plan and
        ''' outlay must have a budget line in the year. "OK" or the message.
        ''' </summary>
        Public Function ChkPlanOulDataM(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal strAcmWordNum As String) As String
            Dim dt As DataTable = MsDbFun.Query(Nothing, "SELECT V.acvNo FROM actVisa V WHERE V.acmYear=@p0 AND V.acmNo=@p1 AND NOT EXISTS (SELECT * FROM bgtBudget B" & _
                " WHERE B.bgtYear=V.acmYear AND B.bgtDepCode=V.acvBgtDepCode AND B.plnCode=V.acvPlanCode AND B.codCodeVer=V.codCodeVer" & _
                " AND B.oulOutlayCode=V.oulOutlayCode) ORDER BY V.acvNo", intYear, intAcmNo)
            If dt.Rows.Count = 0 Then Return "OK"
            Dim lstNo As New List(Of String)
            For Each dr As DataRow In dt.Rows
                lstNo.Add(dr(0).ToString())
            Next
            Return "動支編號 " & strAcmWordNum & " 第 " & String.Join("、", lstNo) & " 筆簽證的單位、計畫、用途別沒有預算，無法審核。"
        End Function

        ''' <summary>
        ''' Finds the case with the 動支編號 (the text before a "-") for the quick search, within what
        ''' the mode lets the user see; "OK" with its number, accounting month (as both months) and
        ''' the unit the sort list filters on (budget unit in mode 5 or when strLoadSortDepFlag is
        ''' not "0", else work unit), or the message.
        ''' </summary>
        Public Function ChkSearchAcmWordNumM(ByVal intYear As Integer, ByVal strSearch As String, ByVal strModFlag As String, ByVal strDepNo As String, _
                                             ByVal strKidNum As String, ByVal strBgtKind As String, ByVal strP7 As String, ByVal strLoadSortDepFlag As String, _
                                             ByVal strShowNotUnitPass As String, ByRef strAcmWordNum As String, ByRef intAcmNo As Integer, _
                                             ByRef intEMonth As Integer, ByRef intSMonth As Integer, ByRef strWorkUnitNo As String) As String
            Dim strWordNum As String = (strSearch & "").Split("-"c)(0).Trim()
            Dim bolBgtUnit As Boolean = strModFlag = "5" OrElse strLoadSortDepFlag & "" <> "0"
            Dim lstVals As New ArrayList From {intYear, strWordNum}
            Dim strSql As String = "SELECT M.acmNo, M.acmWordNum, M.acmMonth, " & If(bolBgtUnit, "ISNULL(M.acmBgtUnitNo, M.acmWorkUnitNo)", "M.acmWorkUnitNo") & " AS UnitNo" & _
                " FROM actMain M WHERE M.acmYear=@p0 AND M.acmWordNum=@p1"
            If strKidNum & "" <> "" Then strSql &= " AND ISNULL(M.acmKidNum,'')=@p" & lstVals.Add(strKidNum)
            If strBgtKind & "" <> "" Then strSql &= " AND ISNULL(M.acmBgtKind,'0')=@p" & lstVals.Add(strBgtKind)
            If strModFlag = "2" OrElse strModFlag = "3" Then
                If strShowNotUnitPass = "0" Then strSql &= " AND ISNULL(M.acmUnitPassFlag,'0')='1'"
            Else
                strSql &= " AND " & If(bolBgtUnit, "ISNULL(M.acmBgtUnitNo, M.acmWorkUnitNo)", "M.acmWorkUnitNo") & "=@p" & lstVals.Add(strDepNo & "")
            End If
            Dim dt As DataTable = MsDbFun.Query(Nothing, strSql, lstVals.ToArray())
            If dt.Rows.Count = 0 Then Return "找不到 " & strSearch & " 該筆資料。"
            strAcmWordNum = dt.Rows(0)("acmWordNum") & ""
            intAcmNo = CInt(dt.Rows(0)("acmNo"))
            intSMonth = CInt(Val(dt.Rows(0)("acmMonth") & ""))
            intEMonth = intSMonth
            strWorkUnitNo = dt.Rows(0)("UnitNo") & ""
            Return "OK"
        End Function

        ''' <summary>
        ''' Finds "動支編號" or "動支編號-再簽次號" for the re-sign page's quick search, as
        ''' ChkSearchAcmWordNumM finds the case (of any kind, as the page lists them), and a given
        ''' re-sign must exist. "OK" with the unit the sort list filters on, the case's month and the
        ''' pass state the mode's list shows it under ("1" passed, "0" not: the re-sign's, or the
        ''' lowest of the case's re-signs), or the message.
        ''' </summary>
        Public Function ChkSearchAcmWordNumM1(ByVal intYear As Integer, ByVal strSearch As String, ByVal strModFlag As String, ByVal strDepNo As String, _
                                              ByVal strKidNum As String, ByVal strBgtKind As String, ByVal strBaseKidNum As String, ByVal strLoadSortDepFlag As String, _
                                              ByVal strShowNotUnitPass As String, ByRef strGroup As String, ByRef intMonth As Integer, ByRef strPassKind As String) As String
            Dim strWordNum As String = "", intAcmNo, intSMonth As Integer
            Dim strMsg As String = ChkSearchAcmWordNumM(intYear, strSearch, strModFlag, strDepNo, Nothing, strBgtKind, Nothing, _
                                                        strLoadSortDepFlag, strShowNotUnitPass, strWordNum, intAcmNo, intMonth, intSMonth, strGroup)
            If strMsg <> "OK" Then Return strMsg
            Dim strParts() As String = (strSearch & "").Split("-"c)
            Dim intAcmNo1 As Integer = If(strParts.Length > 1, CInt(Val(strParts(1))), -1)
            If intAcmNo1 > 0 AndAlso CInt(MsDbFun.Scalar(Nothing, "SELECT COUNT(*) FROM actMain1 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2", intYear, intAcmNo, intAcmNo1)) = 0 Then
                Return "找不到 " & strSearch & " 該筆資料。"
            End If
            Dim strFlagSql As String = "SELECT MIN(ISNULL(acmUnitPassFlag,'0')) FROM actMain1"
            If strModFlag = "2" Then strFlagSql = "SELECT MIN(ISNULL(acmPassFlag,'0')) FROM actMain1"
            If strModFlag = "3" Then strFlagSql = "SELECT MIN(ISNULL(acmProdAssFlag,'0')) FROM actMainProd"
            strPassKind = MsDbFun.Scalar(Nothing, strFlagSql & " WHERE acmYear=@p0 AND acmNo=@p1 AND (@p2<0 OR acmNo1=@p2)", intYear, intAcmNo, intAcmNo1) & ""
            If strPassKind = "" Then strPassKind = "0"
            Return "OK"
        End Function

        ''' <summary>The work unit of the re-sign "動支編號-再簽次號"; "" when there is no such re-sign.</summary>
        Public Function GetM1AcmWorkUnitNoData(ByVal intYear As Integer, ByVal strSearch As String) As String
            Dim strParts() As String = (strSearch & "-").Split("-"c)
            Return MsDbFun.Scalar(Nothing, "SELECT MAX(acmWorkUnitNo) FROM actMain1 WHERE acmYear=@p0 AND acmWordNum=@p1 AND acmNo1=@p2", _
                                  intYear, strParts(0).Trim(), CInt(Val(strParts(1)))) & ""
        End Function
    End Module

    ''' <summary>States of a case's later stages.</summary>
    Public Class ActDataStatus

        ''' <summary>
        ''' How many payments of the case (other than the temporary payment the case wrote itself)
        ''' the accounting office has approved, as text; "0" when none.
        ''' </summary>
        Public Shared Function ChkPayDataPassStatus(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal strAcmWordNum As String, _
                                                    Optional ByVal intAcmNo1 As Integer = -1) As String
            Return MsDbFun.Scalar(Nothing, "SELECT COUNT(*) FROM actPay WHERE acmYear=@p0 AND acmNo=@p1 AND ISNULL(acpPassFlag,'0')='1'" & _
                                  " AND ISNULL(acpAutoFlag,'0')<>'1' AND (@p2<0 OR ISNULL(acmNo1,0)=@p2)", intYear, intAcmNo, intAcmNo1).ToString()
        End Function

        ''' <summary>
        ''' Whether the old accounting system has already taken a payment of the case on (its lines
        ''' sent there carry a voucher number, or petty cash has paid them): the message to show,
        ''' "" when it has not. The caller decides by the user's level what the message locks.
        ''' </summary>
        Public Shared Function ChkActDataInCash(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal intPayYear As Integer, ByVal intPayNo As Integer, _
                                                Optional ByVal strLevel As String = Nothing) As String
            Dim dt As DataTable = MsDbFun.Query(Nothing, "SELECT MAX(accVoucherNo) AS VoucherNo, MAX(ISNULL(accCashFlag,'0')) AS CashFlag FROM accExchVisa" & _
                " WHERE acmYear=@p0 AND acmNo=@p1 AND acpPayYear=@p2 AND acpPayNo=@p3", intYear, intAcmNo, intPayYear, intPayNo)
            If dt.Rows(0)("CashFlag") & "" = "1" Then Return "本案已由零用金付款，無法修改或刪除。"
            If dt.Rows(0)("VoucherNo") & "" <> "" Then Return "本案已開立傳票（" & dt.Rows(0)("VoucherNo") & "），無法修改或刪除。"
            Return ""
        End Function
    End Class
End Namespace
