Imports System.Data.SqlClient
Imports ToolsFun

Namespace DB.BaseSql.DAT
    ''' <summary>Bid awards (actMain2, actVisa2).</summary>
    Public Module BaseBidMDL

        ''' <summary>
        ''' Writes the automatic bid award of the case (acmNo1 0) or of its re-sign acmNo1: the next
        ''' acmNo2 under (acmNo, acmNo1) in actMain2 with the money, memo, units and approvals of the
        ''' case (actMain) or re-sign (actMain1), and their budget-visa lines in actVisa2.
        ''' </summary>
        Public Sub SaveAutoBidData(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal intAcmNo1 As Integer, _
                                   Optional ByVal cmd As SqlCommand = Nothing, Optional ByVal tr As SqlTransaction = Nothing, Optional ByVal cn As SqlConnection = Nothing)
            Dim intAcmNo2 As Integer = CInt(MsDbFun.Scalar(tr, "SELECT ISNULL(MAX(acmNo2),0)+1 FROM actMain2 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2", intYear, intAcmNo, intAcmNo1))
            MsDbFun.Exec(tr, "INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmWordNum, acmMarkDate, acmMoney, acmMemo, acmWorkUnitNo, acmBgtUnitNo," & _
                         " acmAutoBidFlag, acmPassFlag, acmPassDate, acmPassUser, acmUnitPassFlag, acmUnitPassDate, acmUnitPassUser)" & _
                         " SELECT acmYear, acmNo, @p2, @p3, acmWordNum, acmMarkDate, acmMoney, acmMemo, acmWorkUnitNo, acmBgtUnitNo, '1', acmPassFlag, acmPassDate," & _
                         " acmPassUser, acmUnitPassFlag, acmUnitPassDate, acmUnitPassUser" & CaseOrReSign("actMain", intAcmNo1) & ";" & _
                         " INSERT INTO actVisa2 (acmYear, acmNo, acmNo1, acmNo2, " & VisaLineCols & ")" & _
                         " SELECT acmYear, acmNo, @p2, @p3, " & VisaLineCols & CaseOrReSign("actVisa", intAcmNo1), intYear, intAcmNo, intAcmNo1, intAcmNo2)
        End Sub

        ''' <summary>Deletes the automatic bid award under (acmNo, acmNo1) and its lines.</summary>
        Public Sub DeleteAutoBidData(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal intAcmNo1 As Integer, _
                                     Optional ByVal cmd As SqlCommand = Nothing, Optional ByVal tr As SqlTransaction = Nothing, Optional ByVal cn As SqlConnection = Nothing)
            MsDbFun.Exec(tr, "DELETE FROM actVisa2 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2 AND acmNo2 IN" & _
                         " (SELECT acmNo2 FROM actMain2 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2 AND acmAutoBidFlag='1');" & _
                         " DELETE FROM actMain2 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2 AND acmAutoBidFlag='1'", intYear, intAcmNo, intAcmNo1)
        End Sub
    End Module
End Namespace
