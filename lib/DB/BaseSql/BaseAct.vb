Imports System.Data
Imports System.Data.SqlClient
Imports ToolsFun

Namespace DB.BaseSql.DAT
    ''' <summary>Cases (actMain) and the approval flags of a stage's table.</summary>
    Public Module BaseAct

        ' InsertActMainData / EditActMainData: the actMain column each argument position (1-based) fills.
        ' Position 69 is "kind:dep" (base item), 64 the transaction; the other positions are not stored.
        Private ReadOnly ActMainArgs As New Dictionary(Of Integer, String) From {
            {3, "acmKidNum"}, {4, "acmMonth"}, {6, "acmAccountDate"}, {11, "acmBgtUnitNo"}, {14, "acmWordNum"}, {15, "acmWordNumSubNo"},
            {16, "acmSourWordNum"}, {17, "acmTopWordNum"}, {18, "acmMarkDate"}, {19, "acmTeaCode"}, {20, "acmLoginUnitNo"},
            {22, "acmLoginUserNo"}, {23, "acmWorkUnitNo"}, {25, "acmWorkUserNo"}, {32, "acmMoney"}, {33, "acmMemo"}, {34, "acmSubMemo"},
            {38, "acmProdLevelKind"}, {39, "acmProdVisaKind"}, {40, "acmProdKind"}, {41, "acmPayName"}, {44, "acmCreateDate"},
            {45, "acmCreateUser"}, {46, "acmModifyDate"}, {47, "acmModifyUser"}, {48, "acmPassFlag"}, {57, "acmEmpNo"},
            {58, "acmUnitPassFlag"}, {60, "acmUnitPassDate"}, {61, "acmUnitPassUser"}, {66, "acmEtcPayment"}, {67, "acmAutoPrePayFlag"},
            {70, "acmVisaKindCode"}, {71, "acmProdMethodCode"}, {73, "acmAutoBidFlag"}, {74, "acpPayHour"}, {75, "acpReturnDate"},
            {77, "acpPrePayDate"}, {78, "acmRequireDepCode"}, {79, "acmRequireUserName"}, {80, "acmCateGrpFlag"}, {82, "acmSelfProdFlag"}}
        Private ReadOnly ActMainDates As Integer() = {6, 18, 44, 46, 60}

        ' Columns and values of an insert or edit, from the arguments (1-based positions).
        Private Sub ActMainValues(ByVal objArgs() As Object, ByVal bolInsert As Boolean, ByVal lstCols As List(Of String), ByVal lstVals As ArrayList)
            For Each kv As KeyValuePair(Of Integer, String) In ActMainArgs
                If Not bolInsert AndAlso (kv.Key = 44 OrElse kv.Key = 45) Then Continue For
                Dim objVal As Object = objArgs(kv.Key - 1)
                lstCols.Add(kv.Value)
                lstVals.Add(If(Array.IndexOf(ActMainDates, kv.Key) >= 0, DbDate(objVal), DbText(objVal)))
            Next
            Dim strItem() As String = (objArgs(68) & ":").Split(":"c)
            lstCols.Add("acmBaseItemsKindCode") : lstVals.Add(DbText(strItem(0)))
            lstCols.Add("acmProdDepCode") : lstVals.Add(DbText(strItem(1)))
        End Sub

        ''' <summary>
        ''' Inserts a case from the page's 92 positional arguments (year, acmNo, kind, accounting month
        ''' and day, ..., see ActMainArgs), within the transaction at position 64.
        ''' </summary>
        Public Sub InsertActMainData(ByVal ParamArray objArgs() As Object)
            Dim lstCols As New List(Of String) From {"acmYear", "acmNo"}
            Dim lstVals As New ArrayList From {CInt(objArgs(0)), CInt(objArgs(1))}
            ActMainValues(objArgs, True, lstCols, lstVals)
            MsDbFun.Exec(TryCast(objArgs(63), SqlTransaction), "INSERT INTO actMain (" & String.Join(", ", lstCols) & ") VALUES (" & _
                         String.Join(", ", lstCols.Select(Function(c, i) "@p" & i)) & ")", lstVals.ToArray())
        End Sub

        ''' <summary>Updates a case from the same 92 positional arguments as InsertActMainData (creation date and user are kept).</summary>
        Public Sub EditActMainData(ByVal ParamArray objArgs() As Object)
            Dim lstCols As New List(Of String)
            Dim lstVals As New ArrayList
            ActMainValues(objArgs, False, lstCols, lstVals)
            lstVals.Add(CInt(objArgs(0))) : lstVals.Add(CInt(objArgs(1)))
            MsDbFun.Exec(TryCast(objArgs(63), SqlTransaction), "UPDATE actMain SET " & String.Join(", ", lstCols.Select(Function(c, i) c & "=@p" & i)) & _
                         " WHERE acmYear=@p" & lstCols.Count & " AND acmNo=@p" & (lstCols.Count + 1), lstVals.ToArray())
        End Sub

        ''' <summary>Deletes a case and its ready flag (its sub-forms delete their own rows).</summary>
        Public Sub DeleteActMainData(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal strUserName As String, _
                                     Optional ByVal objP4 As Object = Nothing, Optional ByVal objP5 As Object = Nothing, Optional ByVal tr As SqlTransaction = Nothing)
            MsDbFun.Exec(tr, "DELETE FROM actMainStage WHERE acmYear=@p0 AND acmNo=@p1; DELETE FROM actMain WHERE acmYear=@p0 AND acmNo=@p1", intYear, intAcmNo)
        End Sub

        ''' <summary>
        ''' Cases of the year with their names, sums of later stages (BidMoney, TmpPayMoney, PayMoney)
        ''' and a pass text, main table aliased M. An argument left at its default does not filter:
        ''' intAcmNo -1, strAcmWordNum Nothing, months 0 (an end month 0 has no upper bound), units
        ''' Nothing. strWhereTxt is appended to the conditions as it is, strOrderTxt is the order (a column and ASC or DESC).
        ''' intStage is the stage level: 0 the case itself (actMain); 1 the cases with their re-signs
        ''' (actMain1), newest first, the re-signs' work unit as MA.assWorkUnitNo; 2 one row per case
        ''' (acmNo1 0) and per re-sign with its bid awards, newest case first (see its SQL).
        ''' </summary>
        Public Function GetAllActMainDT(ByVal intYear As Integer, Optional ByVal strKidNum As String = Nothing, Optional ByVal objP3 As Object = Nothing, _
                                        Optional ByVal intAcmNo As Integer = -1, Optional ByVal strAcmWordNum As String = Nothing, _
                                        Optional ByVal strP6 As String = Nothing, Optional ByVal intSMonth As Integer = 0, Optional ByVal intEMonth As Integer = 0, _
                                        Optional ByVal objP9 As Object = Nothing, Optional ByVal strWorkUnitNo As String = Nothing, _
                                        Optional ByVal strBgtUnitNo As String = Nothing, Optional ByVal intP12 As Integer = -1, _
                                        Optional ByVal intP13 As Integer = 0, Optional ByVal intP14 As Integer = 0, Optional ByVal intP15 As Integer = -1, _
                                        Optional ByVal strField As String = Nothing, Optional ByVal strWhereTxt As String = Nothing, _
                                        Optional ByVal strOrderTxt As String = Nothing, Optional ByVal intStage As Integer = 0, _
                                        Optional ByVal objP20 As Object = Nothing, Optional ByVal objP21 As Object = Nothing, _
                                        Optional ByVal objP22 As Object = Nothing, Optional ByVal objP23 As Object = Nothing) As DataTable
            Dim strSql As String = ""
            Select Case intStage
                Case 0
                    strSql = "SELECT M.acmYear, M.acmNo, M.acmKidNum, M.acmMonth, M.acmWordNum, M.acmWordNumSubNo, CONVERT(varchar, M.acmMarkDate, 111) AS acmMarkDate," & _
                        " M.acmSourWordNum, M.acmTopWordNum, M.acmMoney, M.acmMemo, M.acmSubMemo, M.acmPayName, D.dptName AS DepName, M.acmWorkUnitNo," & _
                        " M.acmBgtUnitNo, M.acmEmpNo, M.acmWorkUserNo, M.acmTeaCode, M.acmPassFlag, M.acmPassUser, CONVERT(varchar, M.acmPassDate, 111) AS acmPassDate," & _
                        " M.acmPassMemo, M.acmUnitPassFlag, M.acmUnitPassUser, CONVERT(varchar, M.acmUnitPassDate, 111) AS acmUnitPassDate," & _
                        " M.acmProdVisaKind, M.acmProdLevelKind, M.acmProdKind, M.acmEtcPayment, M.acmAutoBidFlag, M.acmAutoPrePayFlag, M.acmSelfProdFlag," & _
                        " M.acmBaseItemsKindCode, M.acmProdDepCode, BI.baiName, M.acmVisaKindCode, VK.vskName, M.acmProdMethodCode, PM.pcmName," & _
                        " M.acmRequireDepCode, RD.dptName AS acmRequireDepName, M.acmRequireUserName, CONVERT(varchar, M.acmRequireDate, 111) AS acmRequireDate," & _
                        " M.acmCateGrpFlag, M.acpPayHour, M.acpReturnDate, M.acpPrePayDate," & _
                        " CASE WHEN ISNULL(M.acmPassFlag,'0')='1' THEN N'會計已審' WHEN ISNULL(M.acmUnitPassFlag,'0')='1' THEN N'主管已審' ELSE N'' END AS PassText," & _
                        " (SELECT SUM(B.acmMoney) FROM actMain2 B WHERE B.acmYear=M.acmYear AND B.acmNo=M.acmNo) AS BidMoney," & _
                        " (SELECT SUM(P.acpMoney) FROM actPay P WHERE P.acmYear=M.acmYear AND P.acmNo=M.acmNo AND P.acpAutoFlag='1') AS TmpPayMoney," & _
                        " (SELECT SUM(PV.acvMoney) FROM actPayVisa PV JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=PV.acmNo AND P.acpPayYear=PV.acpPayYear" & _
                        "   AND P.acpPayNo=PV.acpPayNo WHERE PV.acmYear=M.acmYear AND (PV.acmNo=M.acmNo OR PV.acmNoPrv=M.acmNo) AND ISNULL(P.acpAutoFlag,'0')<>'1') AS PayMoney" & _
                        If(strField & "" = "", "", ", " & strField) & _
                        " FROM actMain M LEFT JOIN codDepartName D ON D.dptCode=M.acmWorkUnitNo LEFT JOIN codDepartName RD ON RD.dptCode=M.acmRequireDepCode" & _
                        " LEFT JOIN codBaseItems BI ON BI.baiKindCode=M.acmBaseItemsKindCode AND BI.baiCode=M.acmProdDepCode" & _
                        " LEFT JOIN codVisaKind VK ON VK.vskCode=M.acmVisaKindCode LEFT JOIN codProdMethod PM ON PM.pcmCode=M.acmProdMethodCode"
                Case 1
                    ' One row per case with its re-signs (MA: their count and work unit) and its rows of the later stages.
                    strSql = "SELECT M.acmYear, M.acmNo, M.acmKidNum, M.acmMonth, M.acmWordNum, M.acmWordNumSubNo, CONVERT(varchar, M.acmMarkDate, 111) AS acmMarkDate," & _
                        " M.acmMoney, M.acmMemo, D.dptName AS DepName, M.acmWorkUnitNo, M.acmWorkUserNo, ISNULL(MA.ReSignCnt,0) AS ReSignCnt," & _
                        " (SELECT COUNT(*) FROM actMain2 B WHERE B.acmYear=M.acmYear AND B.acmNo=M.acmNo) AS BidCnt," & _
                        " (SELECT COUNT(*) FROM actPay P WHERE P.acmYear=M.acmYear AND P.acmNo=M.acmNo) AS PayCnt" & _
                        If(strField & "" = "", "", ", " & strField) & _
                        " FROM actMain M LEFT JOIN codDepartName D ON D.dptCode=M.acmWorkUnitNo LEFT JOIN (SELECT acmYear, acmNo, MAX(acmWorkUnitNo) AS assWorkUnitNo," & _
                        " COUNT(*) AS ReSignCnt FROM actMain1 GROUP BY acmYear, acmNo) MA ON MA.acmYear=M.acmYear AND MA.acmNo=M.acmNo"
                Case 2
                    ' One row per case (acmNo1 0) and per re-sign (actMain1): M carries the re-sign's month, date, money, memo and
                    ' units over the case's; with its bid awards (actMain2): their count, money, closed ones (CkLevel) and a closed text.
                    strSql = "SELECT M.acmYear, M.acmNo, M.acmNo1, M.acmKidNum, M.acmMonth, M.acmWordNum, M.acmWordNumSubNo, M.acmMarkDate, M.acmMoney," & _
                        " M.acmMemo, D.dptName AS DepName, M.acmWorkUnitNo, M.acmBgtUnitNo, M.acmWorkUserNo, M.acmCateGrpFlag, ISNULL(B.BidCnt,0) AS BidCnt," & _
                        " B.BidMoney, ISNULL(B.PassCnt,0) AS CkLevel, CASE WHEN B.BidCnt IS NULL THEN N'' WHEN B.PassCnt=B.BidCnt THEN N'已結案' ELSE N'未結案' END AS PassText" & _
                        If(strField & "" = "", "", ", " & strField) & _
                        " FROM (SELECT A.acmYear, A.acmNo, S.acmNo1, A.acmKidNum, ISNULL(R.acmMonth, A.acmMonth) AS acmMonth, A.acmWordNum, A.acmWordNumSubNo," & _
                        " CONVERT(varchar, ISNULL(R.acmMarkDate, A.acmMarkDate), 111) AS acmMarkDate, ISNULL(R.acmMoney, A.acmMoney) AS acmMoney," & _
                        " ISNULL(R.acmMemo, A.acmMemo) AS acmMemo, ISNULL(R.acmWorkUnitNo, A.acmWorkUnitNo) AS acmWorkUnitNo, ISNULL(R.acmBgtUnitNo, A.acmBgtUnitNo) AS acmBgtUnitNo," & _
                        " ISNULL(R.acmWorkUserNo, A.acmWorkUserNo) AS acmWorkUserNo, ISNULL(A.acmCateGrpFlag,'0') AS acmCateGrpFlag FROM actMain A" & _
                        " JOIN (SELECT acmYear, acmNo, 0 AS acmNo1 FROM actMain UNION ALL SELECT acmYear, acmNo, acmNo1 FROM actMain1) S ON S.acmYear=A.acmYear AND S.acmNo=A.acmNo" & _
                        " LEFT JOIN actMain1 R ON R.acmYear=S.acmYear AND R.acmNo=S.acmNo AND R.acmNo1=S.acmNo1) M LEFT JOIN codDepartName D ON D.dptCode=M.acmWorkUnitNo" & _
                        " LEFT JOIN (SELECT acmYear, acmNo, acmNo1, COUNT(*) AS BidCnt, SUM(acmMoney) AS BidMoney, SUM(CASE WHEN acmPassFlag='1' THEN 1 ELSE 0 END) AS PassCnt" & _
                        " FROM actMain2 GROUP BY acmYear, acmNo, acmNo1) B ON B.acmYear=M.acmYear AND B.acmNo=M.acmNo AND B.acmNo1=M.acmNo1"
            End Select
            Dim lstVals As New ArrayList From {intYear}
            strSql &= " WHERE M.acmYear=@p0"
            If strKidNum & "" <> "" Then strSql &= " AND ISNULL(M.acmKidNum,'')=@p" & lstVals.Add(strKidNum)
            If intAcmNo > 0 Then strSql &= " AND M.acmNo=@p" & lstVals.Add(intAcmNo)
            If strAcmWordNum & "" <> "" Then strSql &= " AND M.acmWordNum=@p" & lstVals.Add(strAcmWordNum)
            If intSMonth > 0 Then strSql &= " AND M.acmMonth>=@p" & lstVals.Add(intSMonth)
            If intEMonth > 0 Then strSql &= " AND M.acmMonth<=@p" & lstVals.Add(intEMonth)
            If strWorkUnitNo & "" <> "" Then strSql &= " AND M.acmWorkUnitNo=@p" & lstVals.Add(strWorkUnitNo)
            If strBgtUnitNo & "" <> "" Then strSql &= " AND ISNULL(M.acmBgtUnitNo, M.acmWorkUnitNo)=@p" & lstVals.Add(strBgtUnitNo)
            ' The order is taken only as a page's sort column and direction ("M.acmMoney DESC"); any other text gives the default order.
            If Not Text.RegularExpressions.Regex.IsMatch(strOrderTxt & "", "^\w+(\.\w+)? (ASC|DESC)$") Then strOrderTxt = Nothing
            strSql &= " " & strWhereTxt & " ORDER BY " & If(strOrderTxt & "" = "", Choose(intStage + 1, "M.acmNo", "M.acmNo DESC", "M.acmNo DESC, M.acmNo1"), strOrderTxt)
            Return MsDbFun.Query(Nothing, strSql, lstVals.ToArray())
        End Function

        ''' <summary>The case numbers (acmNo) that carry the word number, joined by ",".</summary>
        Public Function GetAllAcmWordNum(ByVal strAcmWordNum As String) As String
            Dim lstNo As New List(Of String)
            For Each dr As DataRow In MsDbFun.Query(Nothing, "SELECT acmNo FROM actMain WHERE acmWordNum=@p0 ORDER BY acmYear, acmNo", strAcmWordNum & "").Rows
                lstNo.Add(dr(0).ToString())
            Next
            Return String.Join(",", lstNo)
        End Function

        ' The columns a budget-visa line (actVisa, actVisa1, actVisa2, actPayVisa) carries besides its keys.
        Friend Const VisaLineCols As String = "acvNo, acvBgtDepCode, acvPlanCode, codCodeVer, oulOutlayCode, acvMemo, acvMoney, acmNoPrv"

        ' " FROM .. WHERE .." of the case's row in strTable (acmNo1 0) or of its re-sign's in strTable & "1", on the values @p0 year, @p1 acmNo, @p2 acmNo1.
        Friend Function CaseOrReSign(ByVal strTable As String, ByVal intAcmNo1 As Integer) As String
            If intAcmNo1 > 0 Then Return " FROM " & strTable & "1 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2"
            Return " FROM " & strTable & " WHERE acmYear=@p0 AND acmNo=@p1"
        End Function

        ' A sub number as a key value of UpdatePass: Nothing (any) for -1.
        Friend Function SubNo(ByVal intNo As Integer) As Object
            Return If(intNo >= 0, CObj(intNo), Nothing)
        End Function

        ' Sets an approval (the columns strPass & "Flag", "Date", "User", and "Memo" when bolMemo) on the rows of strTable
        ' whose key columns strKeys have the values objKeys; a key whose value is Nothing takes any.
        Friend Sub UpdatePass(ByVal tr As SqlTransaction, ByVal strTable As String, ByVal strPass As String, ByVal strFlag As String, ByVal objPassDate As Object, _
                              ByVal strUser As String, ByVal bolMemo As Boolean, ByVal strMemo As String, ByVal strKeys() As String, ByVal ParamArray objKeys() As Object)
            Dim lstVals As New ArrayList From {strFlag, DbDate(objPassDate), DbText(strUser)}
            Dim strSql As String = "UPDATE " & strTable & " SET " & strPass & "Flag=@p0, " & strPass & "Date=@p1, " & strPass & "User=@p2"
            If bolMemo Then strSql &= ", " & strPass & "Memo=@p" & lstVals.Add(DbText(strMemo))
            Dim lstWhere As New List(Of String)
            For i As Integer = 0 To strKeys.Length - 1
                If objKeys(i) IsNot Nothing Then lstWhere.Add(strKeys(i) & "=@p" & lstVals.Add(objKeys(i)))
            Next
            MsDbFun.Exec(tr, strSql & " WHERE " & String.Join(" AND ", lstWhere), lstVals.ToArray())
        End Sub

        ''' <summary>
        ''' Sets the unit supervisor's approval (flag, date, user) on a case of strTable ("actMain",
        ''' "actMain1", "actMain2"); intAcmNo1 / intAcmNo2 of -1 take every sub number.
        ''' </summary>
        Public Sub UpdateAcmUnitPassFlag(ByVal strTable As String, ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal strFlag As String, _
                                         ByVal objPassDate As Object, ByVal strUser As String, Optional ByVal intP7 As Integer = 0, _
                                         Optional ByVal intAcmNo1 As Integer = -1, Optional ByVal intAcmNo2 As Integer = -1, _
                                         Optional ByVal strP10 As String = Nothing, Optional ByVal cn As SqlConnection = Nothing, _
                                         Optional ByVal cmd As SqlCommand = Nothing, Optional ByVal tr As SqlTransaction = Nothing, _
                                         Optional ByVal objP14 As Object = Nothing)
            UpdatePass(tr, strTable, "acmUnitPass", strFlag, objPassDate, strUser, False, Nothing, {"acmYear", "acmNo", "acmNo1", "acmNo2"}, _
                       intYear, intAcmNo, SubNo(intAcmNo1), SubNo(intAcmNo2))
        End Sub

        ''' <summary>Sets the accounting office's approval (flag, date, user, memo) on a case of strTable, as UpdateAcmUnitPassFlag.</summary>
        Public Sub UpdateAccPassFlag(ByVal strTable As String, ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal strFlag As String, _
                                     ByVal objPassDate As Object, ByVal strUser As String, Optional ByVal intP7 As Integer = -1, _
                                     Optional ByVal intAcmNo1 As Integer = -1, Optional ByVal intAcmNo2 As Integer = -1, _
                                     Optional ByVal strMemo As String = Nothing, Optional ByVal cn As SqlConnection = Nothing, _
                                     Optional ByVal cmd As SqlCommand = Nothing, Optional ByVal tr As SqlTransaction = Nothing, _
                                     Optional ByVal objP14 As Object = Nothing)
            UpdatePass(tr, strTable, "acmPass", strFlag, objPassDate, strUser, True, strMemo, {"acmYear", "acmNo", "acmNo1", "acmNo2"}, _
                       intYear, intAcmNo, SubNo(intAcmNo1), SubNo(intAcmNo2))
        End Sub

        ''' <summary>
        ''' Sets the secretary's confirmation on the case's (or re-sign's) procurement row in
        ''' actMainProd: flag, user, date (today when none is given), memo; a cleared flag clears the date.
        ''' </summary>
        Public Sub UpdateSecrearyFlag(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal intAcmNo1 As Integer, ByVal strFlag As String, _
                                      ByVal strUser As String, Optional ByVal objDate As Object = Nothing, Optional ByVal intP7 As Integer = -1, _
                                      Optional ByVal strMemo As String = Nothing, Optional ByVal cn As SqlConnection = Nothing, _
                                      Optional ByVal cmd As SqlCommand = Nothing, Optional ByVal tr As SqlTransaction = Nothing, _
                                      Optional ByVal objP12 As Object = Nothing)
            Dim objAssDate As Object = If(strFlag = "1", If(DbDate(objDate), Date.Now), Nothing)
            UpdatePass(tr, "actMainProd", "acmProdAss", strFlag, objAssDate, strUser, True, strMemo, {"acmYear", "acmNo", "acmNo1"}, intYear, intAcmNo, intAcmNo1)
        End Sub

        ''' <summary>
        ''' Writes the case's ready flag into its stage table ("1" once the accounting office has
        ''' approved it), from the main table's pass flag; for the re-signs ("actMain1") that of
        ''' re-sign intAcmNo1.
        ''' </summary>
        Public Sub UpdateActReadyFlag(ByVal strStageTable As String, ByVal strMainTable As String, ByVal intYear As Integer, ByVal intAcmNo As Integer, _
                                      ByVal intAcmNo1 As Integer, Optional ByVal intAcmNo2 As Integer = 0)
            Dim strNo1 As String = If(strMainTable = "actMain1", " AND acmNo1=@p2", ""), strCol As String = If(strNo1 = "", "", " acmNo1,")
            MsDbFun.Exec(Nothing, "DELETE FROM " & strStageTable & " WHERE acmYear=@p0 AND acmNo=@p1" & strNo1 & ";" & _
                         " INSERT INTO " & strStageTable & " (acmYear, acmNo," & strCol & " amsReadyFlag, amsReadyDate) SELECT acmYear, acmNo," & strCol & _
                         " CASE WHEN ISNULL(acmPassFlag,'0')='1' THEN '1' ELSE '0' END, GETDATE() FROM " & strMainTable & " WHERE acmYear=@p0 AND acmNo=@p1" & strNo1, intYear, intAcmNo, intAcmNo1)
        End Sub

        ''' <summary>The same ready flag on the bid and the temporary payment the case wrote itself, from their own pass flags.</summary>
        Public Sub UpdateAutoSaveDataReadyFlag(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal intAcmNo1 As Integer)
            MsDbFun.Exec(Nothing, "UPDATE actMain2 SET acmReadyFlag=CASE WHEN ISNULL(acmPassFlag,'0')='1' THEN '1' ELSE '0' END" & _
                         " WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2 AND acmAutoBidFlag='1';" & _
                         " UPDATE actPay SET acpReadyFlag=CASE WHEN ISNULL(acpPassFlag,'0')='1' THEN '1' ELSE '0' END" & _
                         " WHERE acmYear=@p0 AND acmNo=@p1 AND ISNULL(acmNo1,0)=@p2 AND acpAutoFlag='1'", intYear, intAcmNo, intAcmNo1)
        End Sub

        ''' <summary>
        ''' The cases of the year as GetAllActMainDT gives them (main table aliased M), for the pages
        ''' whose cases carry their own payment, with acmNoParent: the case the payment's lines draw
        ''' on when it is another one, else 0. intMonth above 0 keeps that accounting month only;
        ''' the other filters, strField, strWhereTxt and strOrderTxt are as in GetAllActMainDT. The
        ''' parameters named by position only are not used.
        ''' </summary>
        Public Function GetAllVisaDT(ByVal intYear As Integer, Optional ByVal intAcmNo As Integer = -1, Optional ByVal objP3 As Object = Nothing, _
                                     Optional ByVal objP4 As Object = Nothing, Optional ByVal objP5 As Object = Nothing, Optional ByVal objP6 As Object = Nothing, _
                                     Optional ByVal objP7 As Object = Nothing, Optional ByVal objP8 As Object = Nothing, Optional ByVal strKidNum As String = Nothing, _
                                     Optional ByVal intMonth As Integer = 0, Optional ByVal strAcmWordNum As String = Nothing, Optional ByVal objP12 As Object = Nothing, _
                                     Optional ByVal intSMonth As Integer = 0, Optional ByVal intEMonth As Integer = 0, Optional ByVal objP15 As Object = Nothing, _
                                     Optional ByVal strWorkUnitNo As String = Nothing, Optional ByVal strBgtUnitNo As String = Nothing, _
                                     Optional ByVal objP18 As Object = Nothing, Optional ByVal objP19 As Object = Nothing, Optional ByVal objP20 As Object = Nothing, _
                                     Optional ByVal objP21 As Object = Nothing, Optional ByVal objP22 As Object = Nothing, Optional ByVal objP23 As Object = Nothing, _
                                     Optional ByVal objP24 As Object = Nothing, Optional ByVal objP25 As Object = Nothing, Optional ByVal objP26 As Object = Nothing, _
                                     Optional ByVal objP27 As Object = Nothing, Optional ByVal objP28 As Object = Nothing, Optional ByVal strField As String = Nothing, _
                                     Optional ByVal strWhereTxt As String = Nothing, Optional ByVal strOrderTxt As String = Nothing, _
                                     Optional ByVal objP32 As Object = Nothing, Optional ByVal objP33 As Object = Nothing, Optional ByVal objP34 As Object = Nothing, _
                                     Optional ByVal objP35 As Object = Nothing) As DataTable
            Dim strFields As String = "ISNULL((SELECT MAX(PV.acmNoPrv) FROM actPayVisa PV WHERE PV.acmYear=M.acmYear AND PV.acmNo=M.acmNo AND PV.acmNoPrv<>M.acmNo), 0) AS acmNoParent" & _
                If(strField & "" = "", "", ", " & strField)
            Dim strWhere As String = If(intMonth > 0, " AND M.acmMonth=" & intMonth, "") & " " & strWhereTxt
            Return GetAllActMainDT(intYear, strKidNum, Nothing, intAcmNo, strAcmWordNum, Nothing, intSMonth, intEMonth, Nothing, strWorkUnitNo, strBgtUnitNo, _
                                   -1, 0, 0, -1, strFields, strWhere, strOrderTxt)
        End Function

        ''' <summary>
        ''' Writes a payment's ready flag into its stage table strStageTable ("1" once the accounting
        ''' office has approved it in strPayTable), within the caller's transaction if one is given.
        ''' </summary>
        Public Sub UpdatePayReadyFlag(ByVal strStageTable As String, ByVal strPayTable As String, ByVal intYear As Integer, ByVal intAcmNo As Integer, _
                                      ByVal intAcmNo1 As Integer, ByVal intAcmNo2 As Integer, ByVal intPayYear As Integer, ByVal intPayNo As Integer, _
                                      Optional ByVal intP9 As Integer = 0, Optional ByVal cn As SqlConnection = Nothing, _
                                      Optional ByVal cmd As SqlCommand = Nothing, Optional ByVal tr As SqlTransaction = Nothing)
            MsDbFun.Exec(tr, "DELETE FROM " & strStageTable & " WHERE acmYear=@p0 AND acmNo=@p1 AND acpPayYear=@p2 AND acpPayNo=@p3;" & _
                         " INSERT INTO " & strStageTable & " (acmYear, acmNo, acpPayYear, acpPayNo, apsReadyFlag, apsReadyDate) SELECT acmYear, acmNo, acpPayYear, acpPayNo," & _
                         " CASE WHEN ISNULL(acpPassFlag,'0')='1' THEN '1' ELSE '0' END, GETDATE() FROM " & strPayTable & _
                         " WHERE acmYear=@p0 AND acmNo=@p1 AND acpPayYear=@p2 AND acpPayNo=@p3", intYear, intAcmNo, intPayYear, intPayNo)
        End Sub
    End Module
End Namespace
