Imports System.Data.SqlClient
Imports ToolsFun

Namespace DB.BaseSql.DAT
    ''' <summary>Payments (actPay, actPayVisa).</summary>
    Public Module BasePayMDL

        ''' <summary>
        ''' Writes the automatic temporary payment of the case (acmNo1 0) or of its re-sign acmNo1:
        ''' pay no intPayNo of the case's year in actPay with the money, memo and approvals of the
        ''' case (actMain) or re-sign (actMain1), and their budget-visa lines as its lines in actPayVisa.
        ''' </summary>
        Public Sub SaveAutoTempPay(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal intAcmNo1 As Integer, ByVal intP4 As Integer, _
                                   ByVal intP5 As Integer, ByVal intPayNo As Integer, Optional ByVal cmd As SqlCommand = Nothing, _
                                   Optional ByVal tr As SqlTransaction = Nothing, Optional ByVal cn As SqlConnection = Nothing)
            MsDbFun.Exec(tr, "INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acmNo1, acpMoney, acpMemo, acpAutoFlag, acpUnitPassFlag," & _
                         " acpUnitPassDate, acpUnitPassUser, acpPassFlag, acpPassDate, acpPassUser) SELECT acmYear, acmNo, acmYear, @p3, @p2, acmMoney, acmMemo, '1'," & _
                         " acmUnitPassFlag, acmUnitPassDate, acmUnitPassUser, acmPassFlag, acmPassDate, acmPassUser" & CaseOrReSign("actMain", intAcmNo1) & ";" & _
                         " INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acmNo1, " & VisaLineCols & ")" & _
                         " SELECT acmYear, acmNo, acmYear, @p3, @p2, " & VisaLineCols & CaseOrReSign("actVisa", intAcmNo1), intYear, intAcmNo, intAcmNo1, intPayNo)
        End Sub

        ''' <summary>Deletes the automatic temporary payment intPayNo of the case's re-sign intAcmNo1 (0: the case's own) and its lines.</summary>
        Public Sub DeleteAutoTempPay(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal intAcmNo1 As Integer, ByVal intPayNo As Integer, _
                                     Optional ByVal cmd As SqlCommand = Nothing, Optional ByVal tr As SqlTransaction = Nothing, Optional ByVal cn As SqlConnection = Nothing)
            MsDbFun.Exec(tr, "DELETE FROM actPayVisa WHERE acmYear=@p0 AND acmNo=@p1 AND acpPayYear=@p0 AND acpPayNo=@p2 AND EXISTS (SELECT * FROM actPay P" & _
                         " WHERE P.acmYear=@p0 AND P.acmNo=@p1 AND P.acpPayYear=@p0 AND P.acpPayNo=@p2 AND P.acpAutoFlag='1' AND ISNULL(P.acmNo1,0)=@p3);" & _
                         " DELETE FROM actPay WHERE acmYear=@p0 AND acmNo=@p1 AND acpPayYear=@p0 AND acpPayNo=@p2 AND acpAutoFlag='1' AND ISNULL(acmNo1,0)=@p3", intYear, intAcmNo, intPayNo, intAcmNo1)
        End Sub

        ' A payment's keys in UpdatePass: the case, the pay year and number, the re-sign (0 for none).
        Private ReadOnly PayKeys() As String = {"acmYear", "acmNo", "acpPayYear", "acpPayNo", "ISNULL(acmNo1,0)"}

        ''' <summary>Sets the unit supervisor's approval on a payment (pay year, pay no) of the case; intAcmNo1 -1 takes any.</summary>
        Public Sub UpdateAcpUnitPassFlag(ByVal strTable As String, ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal strFlag As String, _
                                         ByVal objPassDate As Object, ByVal strUser As String, Optional ByVal intP7 As Integer = -1, _
                                         Optional ByVal intAcmNo1 As Integer = -1, Optional ByVal intP9 As Integer = -1, _
                                         Optional ByVal intPayYear As Integer = 0, Optional ByVal intPayNo As Integer = 1, _
                                         Optional ByVal intP12 As Integer = -1, Optional ByVal strP13 As String = Nothing, _
                                         Optional ByVal cn As SqlConnection = Nothing, Optional ByVal cmd As SqlCommand = Nothing, _
                                         Optional ByVal tr As SqlTransaction = Nothing)
            UpdatePass(tr, strTable, "acpUnitPass", strFlag, objPassDate, strUser, False, Nothing, PayKeys, intYear, intAcmNo, intPayYear, intPayNo, SubNo(intAcmNo1))
        End Sub

        ''' <summary>Sets the accounting office's approval (flag, date, user, memo) on a payment of the case; intAcmNo1 -1 takes any.</summary>
        Public Sub UpdateAccPassFlag(ByVal strTable As String, ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal intPayYear As Integer, _
                                     ByVal intPayNo As Integer, ByVal strFlag As String, ByVal objPassDate As Object, _
                                     Optional ByVal intP8 As Integer = -1, Optional ByVal intP9 As Integer = 0, Optional ByVal strMemo As String = Nothing, _
                                     Optional ByVal strUser As String = Nothing, Optional ByVal intAcmNo1 As Integer = -1, _
                                     Optional ByVal intP13 As Integer = 0, Optional ByVal cn As SqlConnection = Nothing, _
                                     Optional ByVal cmd As SqlCommand = Nothing, Optional ByVal tr As SqlTransaction = Nothing, _
                                     Optional ByVal objP17 As Object = Nothing)
            UpdatePass(tr, strTable, "acpPass", strFlag, objPassDate, strUser, True, strMemo, PayKeys, intYear, intAcmNo, intPayYear, intPayNo, SubNo(intAcmNo1))
        End Sub

        ''' <summary>
        ''' Marks the case with the 動支編號 finished ("1", with the date its payment was approved, today
        ''' when none is given) or open again ("0", no date), within the caller's transaction.
        ''' </summary>
        Public Sub UpdateMyFinalFlag(ByVal intYear As Integer, ByVal strAcmWordNum As String, ByVal strFlag As String, ByVal objPassDate As Object, _
                                     ByVal objP5 As Object, ByVal strP6 As String, Optional ByVal comtmp As SqlCommand = Nothing, _
                                     Optional ByVal contmp As SqlConnection = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            MsDbFun.Exec(trtmp, "UPDATE actMain SET acmFinalFlag=@p0, acmFinalDate=@p1 WHERE acmYear=@p2 AND acmWordNum=@p3", _
                         strFlag, If(strFlag = "1", If(DbDate(objPassDate), Date.Today), Nothing), intYear, strAcmWordNum & "")
        End Sub
    End Module
End Namespace
